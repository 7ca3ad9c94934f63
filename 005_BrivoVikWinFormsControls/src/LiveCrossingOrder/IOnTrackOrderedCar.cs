/*
 * Per-car track ordering state: read-only car ID, last sector crossing index and time, two SF
 * crossings, stopped flag.
 */
namespace BrivoVik.WinFormsControls.LiveCrossingOrder;

public interface IOnTrackOrderedCar
{
    string CarID { get; }
    int LastSectorIndexCrossing { get; set; }
    double LastSectorTimeCrossing { get; set; }
    double SFCrossing1 { get; set; }
    double SFCrossing2 { get; set; }
    bool IsStoppedOnTrack { get; set; }
}
