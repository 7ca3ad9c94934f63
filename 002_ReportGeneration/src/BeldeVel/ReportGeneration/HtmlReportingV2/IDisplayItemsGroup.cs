/*
 * Contract for a titled group that refers to display items by key.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IDisplayItemsGroup
    {
        string Title { get; set; }
        List<int> DisplayItemsById { get; set; }
    }
}
