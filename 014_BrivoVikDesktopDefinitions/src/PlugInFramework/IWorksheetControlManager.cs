/*
 * Supplies the worksheet control types a plugin offers, each paired with its properties.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public interface IWorksheetControlManager
    {
        List<KeyValuePair<Type, IWorksheetControlProperties>> GetWorksheetControlPropertiesCollection();
    }
}
