/*
 * Lists the page orientations; None comes after Landscape, so it has the value 2.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV1
{
	public enum ePageOrientation
	{
		Portrait = 0,
		Landscape = 1,
		None,
	}
}
