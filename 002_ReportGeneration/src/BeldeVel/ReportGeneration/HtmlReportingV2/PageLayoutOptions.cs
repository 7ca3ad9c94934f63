/*
 * Colour, logo and title settings for the paged layout, held as strings such as "#e6e6e6" or
 * "white". The default builder overload leaves FooterDate null and TotalPages at zero.
 */
namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class PageLayoutOptions : IPageLayoutOptions
    {
        public string HeaderBgColor { get; set; }
		public string HeaderLogo { get; set; }
		public string HeaderTextColor { get; set; }
        public string FooterBgColor { get; set; }
        public string FooterTextColor { get; set; }
        public string MenuBgColor { get; set; }
        public string MenuTextColor { get; set; }
        public string Title { get; set; } 
        public string FooterDate { get; set; }
        public int TotalPages { get; set; }
    }
}
