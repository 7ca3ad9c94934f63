/*
 * Control exposing its scoreboard appearance view model and a Guid that identifies it.
 */
using System;

namespace BrivoVik.WinFormsControls.Scoreboards;

public interface IConfigurableScoreboardAppearance
{
    ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel { get; }

    Guid ControlID { get; }
}
