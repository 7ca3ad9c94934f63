using BrivoVik.Core.Definitions.UIUpdate.Database;
using System;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

/// <summary>
/// Event args carrying a message that is to be submitted to the database.
/// </summary>
public class SubmitDBMessageEventArgs : EventArgs
{
    /// <summary>
    /// Kept exactly as passed, including null; the public setter lets a handler replace it.
    /// </summary>
    public IUIDbMessage Message { get; set; }

    /// <summary>
    /// Constructor.
    /// </summary>
    public SubmitDBMessageEventArgs(IUIDbMessage aMessage)
    {
        Message = aMessage;
    }
}
