/*
 * Sidebar layout settings: the titles, a logo, the item groups and a flag that hides the sidebar.
 * The builder always sets Logo to an empty string.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class SideBarLayout : ISideBarLayout
    {
        public string Title { get; set; }
        public string SideBarTitle { get; set; }
        public string Logo { get; set; }
        public List<IDisplayItemsGroup> DisplayItemGroups { get; set; }
        public bool HideSideBar { get; set; }
    }
}
