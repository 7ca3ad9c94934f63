/*
 * Event data pairing a software state with a software status. Both are set by the constructor and
 * stay writable by any handler that holds the arguments.
 */
using BrivoVik.Core.Definitions.Enums;
using System;

namespace BrivoVik.Core.Definitions.CustomEventArgs
{
    public class SoftwareStateChangedEventArgs : EventArgs
    {
        public SoftwareStateChangedEventArgs(eSoftwareState aSoftwareState, eSoftwareStatus aSoftwareStatus)
        {
            this.SoftwareState = aSoftwareState;
            this.SoftwareStatus = aSoftwareStatus;
        }

        public eSoftwareState SoftwareState { get; set; }
        public eSoftwareStatus SoftwareStatus { get; set; }
    }
}
