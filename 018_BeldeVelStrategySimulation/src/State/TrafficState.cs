/*
 * Mutable record of a traffic car's position, pit and lap timing, exposed through ITrafficState,
 * with Clone producing an independent copy.
 */
namespace BeldeVel.StrategySimulation.State;

public class TrafficState : ITrafficState
{
    /// <summary>
    /// Starts a car on track and unfinished, at distance and times zero, with LapTime,
    /// PitInDistance and PitOutTime set to double.MaxValue and LapTimeChangePerLap set to zero.
    /// </summary>
    public TrafficState() : this(false, false, 0, 0, 0, 0, double.MaxValue, 0, double.MaxValue, double.MaxValue)
    {   
    }

    public TrafficState(bool inPit, bool finished, double distance, double stintDistance, double stintStartTime, double lapStartTime, double lapTime,
        double lapTimeChangePerLap, double pitInDistance, double pitOutTime)
    {
        InPit = inPit;
        Finished = finished;
        Distance = distance;
        StintDistance = stintDistance;
        StintStartTime = stintStartTime;
        LapStartTime = lapStartTime;
        LapTime = lapTime;
        LapTimeChangePerLap = lapTimeChangePerLap;
        PitInDistance = pitInDistance;
        PitOutTime = pitOutTime;
    }

    public bool InPit { get; set; }
    public bool Finished { get; set; }
    public double Distance { get; set; }
    public double StintDistance { get; set; }
    public double StintStartTime { get; set; }
    public double LapStartTime { get; set; }
    public double LapTime { get; set; }
    public double LapTimeChangePerLap { get; set; }
    public double PitInDistance { get; set; }
    public double PitOutTime { get; set; }

    /// <summary>
    /// All ten properties are value types, so the copy shares nothing and can be changed without
    /// touching the source.
    /// </summary>
    public TrafficState Clone()
    {
        return new TrafficState(InPit, Finished, Distance, StintDistance, StintStartTime, LapStartTime, LapTime,
            LapTimeChangePerLap, PitInDistance, PitOutTime);
    }
}
