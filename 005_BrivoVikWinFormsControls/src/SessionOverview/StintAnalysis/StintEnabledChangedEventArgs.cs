/*
 * Carries the stint whose enabled flag a double-click toggled, plus the new flag value, for
 * StintAnalysisStint.StintEnabledChanged.
 */
using System;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintEnabledChangedEventArgs : EventArgs
    {
        public StintAnalysisStint Stint { get; set; }
        public bool IsEnabled { get; set; }

        public StintEnabledChangedEventArgs(StintAnalysisStint aStint, bool anIsEnabled)
        {
            Stint = aStint;
            IsEnabled = anIsEnabled;
        }
    }
}
