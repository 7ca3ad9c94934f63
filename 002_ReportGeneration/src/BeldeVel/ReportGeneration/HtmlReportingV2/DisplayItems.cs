/*
 * Holds display items keyed by integer, plus their display order as an array of those keys.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
	public class DisplayItems : IDisplayItems
    {
        public Dictionary<int, IDisplayItem> Items { get; set; }
        public int[] Order { get; set; }
    }
}
