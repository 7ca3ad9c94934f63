/*
 * A titled group for the sidebar layout that refers to display items by their keys in
 * DisplayItems.Items.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class DisplayItemsGroup : IDisplayItemsGroup
    {
        public string Title { get; set; }
        public List<int> DisplayItemsById { get; set; }
    }
}
