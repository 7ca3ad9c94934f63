/*
 * Reports a change in pit light status, with IsPitEntry flagging whether it concerns the entry
 * light, together with the session time and time of day of the change. The message is addressed to
 * item "All" instead of a car, both when it is built and when it is cloned. No target control or
 * sender is passed to the base.
 */
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class PitLightChangedUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        public PitLightChangedUIUpdateMessage() :base("")
        {
        }

        public PitLightChangedUIUpdateMessage(bool isPitEntry, ePitLightStatus pitLightStatus, double sessionTime, double timeOfDay) : base("All")
        {
            IsPitEntry = isPitEntry;
            PitLightStatus = pitLightStatus;
            SessionTime = sessionTime;
            TimeOfDay = timeOfDay;
        }

        #endregion

        #region Properties

        public bool IsPitEntry { get; set; }
        public ePitLightStatus PitLightStatus { get; set; }
        public double SessionTime { get; set; }
        public double TimeOfDay { get; set; }

        #endregion

        public override IUIUpdateMessage Clone()
        {
            return new PitLightChangedUIUpdateMessage(IsPitEntry, PitLightStatus, SessionTime, TimeOfDay);
        }
    }
}
