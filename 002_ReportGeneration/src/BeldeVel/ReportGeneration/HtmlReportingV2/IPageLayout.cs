/*
 * Describes a paged report: an integer ordering list, pages keyed by integer, and shared options
 * with colour strings, logo, title, footer date and page total.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IPageLayout
    {
        List<int> PageOrder { get; set; }
        Dictionary<int, IPage> Pages { get; set; }
        IPageLayoutOptions Options { get; set; }
    }

    public interface IPageLayoutOptions
    {
        string FooterDate { get; set; }
        string MenuTextColor { get; set; }
        string MenuBgColor { get; set; }
        string HeaderBgColor { get; set; }
        string HeaderLogo { get; set; }
        string HeaderTextColor { get; set; }
        string FooterTextColor { get; set; }
        /// <summary>
        /// Set on its own; nothing here ties it to the Pages count.
        /// </summary>
        int TotalPages { get; set; }
        string FooterBgColor { get; set; }
        string Title { get; set; }
    }

}
