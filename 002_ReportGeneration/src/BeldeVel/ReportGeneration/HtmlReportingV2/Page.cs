/*
 * One page of the paged layout; the builder sets id to the item's index and PageNumber to one more
 * than that.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class Page : IPage
    {
        public int id { get; set; }
        public List<int> DisplayItemsById { get; set; }
        public string HeaderText { get; set; }
        public string FooterText { get; set; }
        public int PageNumber { get; set; }
        public bool Landscape { get; set; }
    }
}
