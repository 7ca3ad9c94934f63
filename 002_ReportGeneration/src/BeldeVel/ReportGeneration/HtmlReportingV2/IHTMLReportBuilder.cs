/*
 * Each method builds a report for one layout and writes it to the given file path. The short
 * BuildPagedReport overload supplies default page options; the longer one takes the caller's
 * options and a landscape flag that defaults to true.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IHTMLReportBuilder
    {
        void BuildPagedReport(string aFilePath, string aTitle, List<IDisplayItem> aListOfDisplayItems);
        void BuildPagedReport(string aFilePath, string aTitle, List<IDisplayItem> aListOfDisplayItems, IPageLayoutOptions aPageLayoutOptions, bool LandscapeReport = true);
        void BuildPostEventReport(string aFilePath, string aTitle, DisplayItem displayItem, Dictionary<string, string> logoMap);
        void BuildSideBarReport(string aFilePath, string aTitle, string aSideBarTitle, List<IDisplayItem> displayItems, List<IDisplayItemsGroup> displayItemGroups, bool hideSideBar = false);
    }
}
