/*
 * Declares a layout holding a title and one integer display item id.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IPostEventReportLayout
    {
        string Title { get; set; }
        int DisplayItemId { get; set; }

    }
}
