/*
 * Tracks a simulated safety car's progress as a lap fraction plus whole laps, advanced by Step and
 * driven by the shared Track's status. The lap count gates PitOpen and CaughtSafetyCar, while
 * TimeToCatchNextSafetyCar uses the fraction to estimate when a car closes the gap.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Models;
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Models;

public class SafetyCars
{
    private Track _track;
    private int _laps;
    private double _position;

    public SafetyCars( SimulationRaceParameters parameters, Track track )
    {
        Parameters = parameters;
        _track     = track;
    }

    public SimulationRaceParameters Parameters { get; set; }

    public int Laps => _laps;

    public void Setup()
    {
        _position = 0;
        _laps     = 0;
    }

    public void Step( double step, double currentTime )
    {
        if( _track.Status == TrackStatus.SafetyCar && _track.StatusChanged )
        {
            _laps     = 0;
            _position = 0;
        }
        else if( _track.Status == TrackStatus.Green )
        {
            _laps = 0;
            return;
        }

        // Runs for every non-green status; e.g. SafetyCarLapTime 120 and step 300 add 2.5, leaving
        // 2 laps and position 0.5.
        _position += step / Parameters.SafetyCarLapTime;

        if( _position >= 1.0 )
        {
            while( _position >= 1.0 )
            {
                _position--;
                _laps++;
            }
        }
    }

    public double DistanceToNextSafetyCar( double position )
    {
        if( _position > position )
            return _position - position;
        else
            return 1.0 + ( _position - position );
    }

    public bool CaughtSafetyCar( double position )
    {
        return _laps >= 1;
    }

    public double TimeToCatchNextSafetyCar( double distance, double lapTime, double lapTimeChangePerLap )
    {
        double d = DistanceToNextSafetyCar( distance - Math.Floor( distance ) );
        double t;

        double a = Parameters.SafetyCarLapTime;
        double l = lapTime;

        // Gap divided by the closing rate 1/l - 1/a: with a 120, l 100 and d 0.5 this gives 300
        // seconds.
        t = d / ( a - l ) * l * a;

        if (t <= 0.001)
            return double.MaxValue;
        return t;
    }

    public bool PitOpen => _track.Status != TrackStatus.SafetyCar || Laps >= Parameters.SafetyCarLapsUntilPitOpens;
}
