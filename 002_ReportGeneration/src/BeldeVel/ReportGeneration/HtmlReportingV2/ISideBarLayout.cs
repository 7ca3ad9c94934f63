/*
 * Declares a sidebar layout: two titles, a logo string, display item groups, and a flag hiding the
 * sidebar.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface ISideBarLayout
    {
        string Title { get; set; }
        string SideBarTitle { get; set; }
        string Logo { get; set; }
        List<IDisplayItemsGroup> DisplayItemGroups { get; set; }
        bool HideSideBar { get; set; }
    }

}
