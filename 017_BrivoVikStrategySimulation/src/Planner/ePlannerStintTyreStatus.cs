/*
 * Tyre status for a planner stint, with a Display name for each value.
 */
using System.ComponentModel.DataAnnotations;
namespace BrivoVik.StrategySimulation.Planner
{
    public enum ePlannerStintTyreStatus
    {
        [Display(Name = "New")]
        New,
        [Display(Name = "Double")]
        Double,
        [Display(Name = "Reused")]
        Reused
    }
}
