/*
 * Holds four optional double readings (first, minimum, maximum and last), each null when absent.
 */
namespace BrivoVik.CalvaLor.Models
{
    class ReportEnergyResponse
    {
        public double? First { get; set; }
        public double? Min { get; set; }
        public double? Max { get; set; }
        public double? Last { get; set; }
    }
}
