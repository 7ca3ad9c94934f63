/*
 * A named ribbon tab that holds ribbon bars.
 */
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class HHRibbonTab
    {
        public HHRibbonTab(string aTabName)
        {
            TabName = aTabName;
        }

        public string TabName { get; }

        /// <summary>
        /// Starts empty and has no setter, so callers add bars to this list.
        /// </summary>
        public List<HHRibbonBar> Bars { get; } = new List<HHRibbonBar>();
    }
}
