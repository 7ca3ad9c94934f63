/*
 * Event data handing over a list of technical pit stops; the list reference is stored as given and
 * can be replaced through the setter.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.DataContainers
{
    public class TechnicalPitStopChangedEventArgs : EventArgs
    {
        public TechnicalPitStopChangedEventArgs(List<TechnicalPitStop> technicalPitStops)
        {
            this.TechnicalPitStops = technicalPitStops;
        }
        public List<TechnicalPitStop> TechnicalPitStops { get; set; }
    }

}
