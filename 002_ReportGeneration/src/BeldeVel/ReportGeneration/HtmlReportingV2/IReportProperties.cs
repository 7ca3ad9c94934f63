/*
 * Exposes a single settable string, Layout, as the report's properties.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IReportProperties
    {
        string Layout { get; set; }
    }
}
