/*
 * Plain data holders: one describes a car crossing a timing loop, the other pairs a timing line
 * with the line before it and an expected time between them.
 */
namespace BrivoVik.WinFormsControls.TowAnalysis;

public class TowAnalysisLoopCrossing
{
    /// <summary>
    /// This form marks a pit-loop crossing; name, times and lap stay unset.
    /// </summary>
    public TowAnalysisLoopCrossing()
    {

        IsPitLoop = true;
    }

    public TowAnalysisLoopCrossing(string loopName, double? crossingTime, double? crossingGapToCarInFront, int lapNumber)
    {
        LoopName = loopName;
        CrossingTime = crossingTime;
        CrossingGapToCarInFront = crossingGapToCarInFront;
        IsPitLoop = false;
        LapNumber = lapNumber;
    }

    public bool IsPitLoop { get; set; }

    public string LoopName { get; set; }

    public double? CrossingTime { get; set; }

    public double? CrossingGapToCarInFront { get; set; }

    public double? RollingLapTime { get; set; }

    public double? RollingLapTimeMinGapToCarInFront { get; set; }
    public int LapNumber { get; set; }
}

public class OnTrackLoopInformation
{
    /// <summary>
    /// The car container looks up PreviousTimeLine to turn a crossing at Name into a sector time.
    /// </summary>
    public OnTrackLoopInformation(string previousTimeLine, string name,  double expectedTime)
    {
        Name = name;
        PreviousTimeLine = previousTimeLine;
        ExpectedTime = expectedTime;

    }

    public string Name { get; }

    public string PreviousTimeLine { get; }

    public double ExpectedTime { get; }
}
