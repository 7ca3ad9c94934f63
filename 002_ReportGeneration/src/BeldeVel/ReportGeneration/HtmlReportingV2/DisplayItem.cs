/*
 * A plain, settable IDisplayItem; Data is an untyped payload that goes into the report JSON as it
 * is.
 */
using System;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class DisplayItem : IDisplayItem
    {
        public int Id { get; set; }
        public string Type { get; set; }
        public string Name { get; set; }
        public object Data { get; set; }
    }
}
