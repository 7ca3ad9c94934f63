/*
 * Display names give the spaced labels shown for each sub type through DataAnnotations.
 */
using System.ComponentModel.DataAnnotations;

namespace BeldeVel.StrategySimulation.Strategy;

public enum eStrategyPlanSubType
{
    [Display( Name = "Go Long" )]
    GoLong,
    [Display( Name = "Go Short" )]
    GoShort,
    [Display( Name = "Even Stints" )]
    EvenStints
}
