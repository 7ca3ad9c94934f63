/*
 * Event data with no payload; raising the event is the whole signal.
 */
using System;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems
{
    public class StrategyOverviewFilterRefreshedEventArgs : EventArgs
    {
        public StrategyOverviewFilterRefreshedEventArgs()
        {
        }
    }
}
