/*
 * Shared report settings: the layout name and an optional map from string to string of logos.
 */
using System.Collections.Generic;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public class ReportProperties : IReportProperties
    {
        public string Layout { get; set; }

        public Dictionary<string, string> LogoMap { get; set; }
    }
}
