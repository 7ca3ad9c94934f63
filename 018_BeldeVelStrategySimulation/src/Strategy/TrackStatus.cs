/*
 * Track conditions; Track starts at Green and SafetyCars resets on it.
 */
namespace BeldeVel.StrategySimulation.Strategy;

public enum TrackStatus
{
    Green,
    FullCourseYellow,
    VirtualSafetyCar,
    PrepareForFCY,
    SafetyCar
}
