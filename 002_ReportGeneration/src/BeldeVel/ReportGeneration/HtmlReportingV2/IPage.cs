/*
 * Declares one report page: an integer id, an integer item list, header and footer text, page
 * number and landscape flag.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IPage
    {
        int id { get; set; }
        List<int> DisplayItemsById { get; set; }
        string HeaderText { get; set; }
        string FooterText { get; set; }
        int PageNumber { get; set; }
        bool Landscape { get; set; }
    }
}
