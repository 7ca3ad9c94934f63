/*
 * Carries one car's qualifying figures for a target control: a lap time, a validity flag, a
 * projected improvement, the times needed for overall and class pole, and a per-driver list of lap
 * values held in DriverWECQualiResults. The full constructor always passes Guid.Empty as the
 * sender to the base.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class WECQualifyingResultUIUpdateMessage : BaseUIUpdateMessage
{
    public double LapTime { get; set; }

    public bool IsResultValid { get; set; }
    public double ProjectedLapTimeImprovement { get; set; }
    public double TimeRequiredForPoleOverall { get; set; }
    public double TimeRequiredForPoleClass { get; set; }

    public List<DriverWECQualiResults> ListOfDriverWECQualiResults { get; set; }

    public WECQualifyingResultUIUpdateMessage() : base("")
    {
    }
    public WECQualifyingResultUIUpdateMessage(string aCarID, Guid aControlID, double aLapTime,
        bool anIsResultValid, double aProjectedLapTime,
        double aTimeRequiredForPoleOverall, double aTimeRequiredForPoleClass,
        List<DriverWECQualiResults> aListOfDriverWECQualiResults) :
        base(aCarID, aControlID, Guid.Empty)
    {
        LapTime = aLapTime;
        IsResultValid = anIsResultValid;
        ProjectedLapTimeImprovement = aProjectedLapTime;
        TimeRequiredForPoleOverall = aTimeRequiredForPoleOverall;
        TimeRequiredForPoleClass = aTimeRequiredForPoleClass;
        ListOfDriverWECQualiResults = aListOfDriverWECQualiResults;
    }

    /// <summary>
    /// The clone shares the same driver list and its inner lap lists, so editing them affects both
    /// messages.
    /// </summary>
    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new WECQualifyingResultUIUpdateMessage(myItemID, myTargetControlID, LapTime, IsResultValid,
            ProjectedLapTimeImprovement, TimeRequiredForPoleOverall, TimeRequiredForPoleClass,
            ListOfDriverWECQualiResults);
    }
}

/// <summary>
/// Pairs a driver ID with that driver's lap values; the list is stored by reference, not copied.
/// </summary>
public class DriverWECQualiResults
{
    public string DriverID { get; set; }

    public List<double> Laps { get; set; }

    public DriverWECQualiResults(string aDriverID, List<double> aLaps)
    {
        DriverID = aDriverID;

        Laps = aLaps;
    }
}
