/*
 * Holds the factory that creates a new control of one worksheet type.
 */
using BrivoVik.Desktop.Definitions.Worksheet;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public interface IWorksheetControlProperties
    {
        Func<IWorksheetControl> NewControlCreator { get; }
    }
}
