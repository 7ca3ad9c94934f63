/*
 * Post-event layout: a title and the key of its single display item.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class PostEventReportLayout : IPostEventReportLayout
    {
        public string Title { get; set; }

        public int DisplayItemId { get; set; }
    }
}
