/*
 * A named group of ribbon buttons.
 */
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class HHRibbonBar
    {
        public HHRibbonBar(string aBarName)
        {
            BarName = aBarName;
        }

        public string BarName { get; }

        /// <summary>
        /// Starts empty and can't be replaced, so callers add buttons to this list.
        /// </summary>
        public List<HHRibbonButton> Buttons { get; } = new List<HHRibbonButton>();
    }
}
