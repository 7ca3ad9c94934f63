/*
 * Contract for the keyed item collection and its display order.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
	public interface IDisplayItems
	{
		Dictionary<int, IDisplayItem> Items { get; set; }
		int[] Order { get; set; }
	}
}
