/*
 * Contract for one report entry: an id, a type, a name and an arbitrary payload.
 */
using System;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public interface IDisplayItem
    {
        int Id { get; set; }
        string Type { get; set; }
        string Name { get; set; }
        object Data { get; set; }
    }
}
