/*
 * Driving-time values a scoreboard row exposes, each a settable TimeDataType: time in car over six
 * hours, time to maximum and minimum driving time, and race-finish and stint return times.
 */
namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.Interfaces;

public interface IDrivingTimeScoreboardDataContainer
{
    TimeDataType TimeInCarLast6Hours { get; set; }
    TimeDataType TimeUntilMaxDrivingTime { get; set; }
    TimeDataType TimeToReachMinDrivingTime { get; set; }
    TimeDataType SessionTimewillViolate4in6 { get; set; }
    TimeDataType TimeToGetBackInCarForFourHourStint { get; set; }
    TimeDataType ElapsedTimeCanFinishRaceWithNoDriverChange { get; set; }
}
