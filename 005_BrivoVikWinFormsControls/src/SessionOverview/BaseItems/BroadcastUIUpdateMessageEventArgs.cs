/*
 * Carries one UI update message as event data, so a handler receives it through Message.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public class BroadcastUIUpdateMessageEventArgs : EventArgs
{
    public IUIUpdateMessage Message { get; set; }

    public BroadcastUIUpdateMessageEventArgs(IUIUpdateMessage aMessage)
    {
        Message = aMessage;
    }
}
