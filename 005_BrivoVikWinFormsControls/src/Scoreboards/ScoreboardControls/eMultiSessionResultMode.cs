/*
 * Multi-session results use either the best lap time or an average across sessions.
 */
namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;

public enum eMultiSessionResultMode
{
    BestLapTime,
    AverageFromAllSessions
}
