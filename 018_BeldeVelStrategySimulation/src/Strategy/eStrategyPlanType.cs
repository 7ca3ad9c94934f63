/*
 * Shares names and numeric values 0 to 2 with eStrategyPlanSubType, then adds PitNow and Custom,
 * each with a spaced display label.
 */
using System.ComponentModel.DataAnnotations;

namespace BeldeVel.StrategySimulation.Strategy;

public enum eStrategyPlanType
{
    [Display( Name = "Go Long" )]
    GoLong,
    [Display( Name = "Go Short" )]
    GoShort,
    [Display( Name = "Even Stints" )]
    EvenStints,
    [Display( Name = "Pit Now" )]
    PitNow,
    [Display( Name = "Custom" )]
    Custom
}
