/*
 * Replays a list of timed track status changes: Setup stacks them earliest on top, and each Step
 * compares the current time with the next pending change, switching Status and raising
 * StatusChanged for that one call once the time is passed. NextStep tells the caller how far to
 * advance to land just after the next change. Setup must run before Step, which needs the stack.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Models;
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Models;

public class Track
{
    protected List<TrackStatusChange>    _trackStatusChanges;
    protected Stack<TrackStatusChange>   _trackStatusChangeStack;
    protected bool                       _finished;
    protected TrackStatus                _status;
    protected TrackStatus                _previousStatus;
    protected bool                       _statusChanged;
    protected double                     _nextStatusChangeTime;
    protected TrackStatusChange          _nextStatusChange;
    protected double                     _nextStep;
    
    /// <summary>
    /// Filled in FL, FR, RL, RR order, matching TyreSet indices.
    /// </summary>
    public double[] TyreUsageRatios;
    
    public Track( SimulationRaceParameters parameters, List<TrackStatusChange> trackStatusChanges )
    {
        Parameters       = parameters;
        _trackStatusChanges = trackStatusChanges;

        TyreUsageRatios = new double[ 4 ];

        TyreUsageRatios[ 0 ] = Parameters.TyreUsageRatioFL;
        TyreUsageRatios[ 1 ] = Parameters.TyreUsageRatioFR;
        TyreUsageRatios[ 2 ] = Parameters.TyreUsageRatioRL;
        TyreUsageRatios[ 3 ] = Parameters.TyreUsageRatioRR;
    }

    public SimulationRaceParameters Parameters { get; }

    public bool Finished => _finished;

    public TrackStatus Status => _status;

    public TrackStatus PreviousStatus => _previousStatus;

    public bool StatusChanged => _statusChanged;

    public double RaceDuration { get; private set; }

    public void Setup( double currentTime, double raceDuration )
    {
        _finished = false;

        _status = _previousStatus = TrackStatus.Green;
        _statusChanged            = false;

        // Sorting descending puts the earliest change on top, so Pop returns changes in time
        // order.
        _trackStatusChangeStack = new Stack<TrackStatusChange>( _trackStatusChanges.OrderByDescending( c => c.Time ).ToList() );

        RaceDuration = raceDuration;

        UpdateNextStatusChange( currentTime );
    }

    public double NextStep => _nextStep;

    public void Step( double step, double currentTime )
    {
        // Strictly greater, which is why NextStep adds EPSILON: a step of exactly the remaining
        // time would not trigger the change.
        if( currentTime > _nextStatusChangeTime )
        {
            _previousStatus = _status;
            _status         = _nextStatusChange.Status;

            _statusChanged = true;

            UpdateNextStatusChange( currentTime );
        }
        else
        {
            _statusChanged = false;
            _previousStatus = _status;
            
            // E.g. change at 600, now 580: the caller is told to step 20 plus EPSILON.
            _nextStep = ( _nextStatusChangeTime - currentTime ) + Simulator.EPSILON;

            if (_nextStep < 0)
                _nextStep = double.MaxValue;
        }
    }

    private void UpdateNextStatusChange( double currentTime )
    {
        if( _trackStatusChangeStack.Count > 0 )
        {
            _nextStatusChange     = _trackStatusChangeStack.Pop();
            _nextStatusChangeTime = _nextStatusChange.Time;

            _nextStep = ( _nextStatusChangeTime - currentTime ) + Simulator.EPSILON;

            // Changes already due are applied straight to Status, without setting StatusChanged,
            // until one lies ahead or the stack is empty.
            while( _nextStatusChangeTime <= currentTime && _trackStatusChangeStack.Count > 0 )
            {
                _status = _nextStatusChange.Status;

                _nextStatusChange = _trackStatusChangeStack.Pop();

                if( _nextStatusChange != null )
                {
                    _nextStatusChangeTime = _nextStatusChange.Time;

                    _nextStep = ( _nextStatusChangeTime - currentTime ) + Simulator.EPSILON;
                }
                else
                    _nextStep = double.MaxValue;
            }

            // If the last change popped is already past, NextStep becomes MaxValue but the change
            // stays pending and a later Step applies it.
            if (_nextStep < 0)
                _nextStep = double.MaxValue;
        }
        else
        {
            // No changes left, so Step never switches status again.
            _nextStatusChangeTime = _nextStep = double.MaxValue;
        }
    }
}
