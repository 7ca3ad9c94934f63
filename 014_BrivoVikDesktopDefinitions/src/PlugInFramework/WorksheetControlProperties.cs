/*
 * IWorksheetControlProperties that keeps the factory delegate passed in, unchecked, so a null
 * creator is stored as null.
 */
using BrivoVik.Desktop.Definitions.Worksheet;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class WorksheetControlProperties : IWorksheetControlProperties
    {
        public WorksheetControlProperties(Func<IWorksheetControl> aNewControlCreator)
        {
            NewControlCreator = aNewControlCreator;
        }

        public Func<IWorksheetControl> NewControlCreator { get; }
    }
}
