/*
 * Immutable value holding a processed message's update flag, reference number and driver id.
 */
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    public readonly record struct MessageProcessingResult(bool UpdateNeeded, int ReferenceNumber, string DriverId);
}
