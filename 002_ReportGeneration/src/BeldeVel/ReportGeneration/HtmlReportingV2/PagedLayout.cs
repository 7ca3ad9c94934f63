/*
 * Paged layout: the page keys in display order, the pages by key, and the header and footer
 * options they share.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class PagedLayout : IPageLayout
    {
        public List<int> PageOrder { get; set; }
        public Dictionary<int, IPage> Pages { get; set; }
        public IPageLayoutOptions Options { get; set; }
    }
}
