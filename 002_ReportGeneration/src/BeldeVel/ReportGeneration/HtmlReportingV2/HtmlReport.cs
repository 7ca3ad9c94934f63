/*
 * Root object serialized into the report template. The builders fill only the layout property that
 * matches Report.Layout and leave the other two null.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class HtmlReport : IHtmlReport
    {
        public IReportProperties Report { get; set; }
        public IDisplayItems DisplayItems { get; set; }

        // Optional based on Layout type
        public ISideBarLayout SideBarLayout { get; set; }
        public IPageLayout PagedLayout { get; set; }
        public IPostEventReportLayout PostEventReportLayout { get; set; }
}
}
