/*
 * Contract for the serialized report root: shared properties and items, plus one slot for each
 * layout.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IHtmlReport
    {
        IReportProperties Report { get; set; }
        IDisplayItems DisplayItems { get; set; }
        ISideBarLayout SideBarLayout { get; set; }
        IPostEventReportLayout PostEventReportLayout { get; set; }
        IPageLayout PagedLayout { get; set; }
    }
}
