    /*
     * Defines a UI update message with a snapshot of session state: identity and names, session
     * and remaining time, accumulated green, yellow and red time, track status, timing since
     * recent events, time of day and its skew, last yellow flag times, laps remaining, length, UTC
     * offset, session type, pit entry and exit light states, time-of-day mode and start time.
     * Every constructor passes an empty item ID to the single-argument base, so the message is
     * tied neither to a car nor to "All". The full constructor takes all 24 values and Clone
     * passes them back in the same order.
     */
    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class SessionStatusUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// Only SessionTime, TrackStatus and TimeRemaining have short JSON names ("st", "ts" and
        /// "tr"); every other property is serialized under its full name.
        /// </summary>
        public Guid SessionID { get; set; }

        [JsonProperty(PropertyName="st")]
        public double SessionTime { get; set; }

        [JsonProperty(PropertyName="ts")]
        public eTrackStatus TrackStatus { get; set; }

        [JsonProperty(PropertyName="tr")]
        public double TimeRemaining { get; set; }

        public double GreenTime { get; set; }
        
        public double YellowTime { get; set; }
        
        public double RedTime { get; set; }
        
        public double SecondsSinceLastStatusChange { get; set; }
        
        public double SecondsSinceLastCarOnTrackMessage { get; set; }
        
        public double TimeOfDaySkewSeconds { get; set; }
        
        public bool EventBlockEnabled { get; set; }

        public string SessionName 
        { 
            get; 
            set; 
        }

        public string UserAppliedSessionName
        {
            get;
            set;
        }

        public double TimeOfDay { get; set; }
        
        public double LastYellowFlagStartTime { get; set; }
        
        public double LastYellowFlagEndTime { get; set; }

        public int NumberOfLapsRemaining { get; set; }

        public double SessionLength { get; set; }

        public double UTCOffset {  get; set; }

        public eSessionType SessionType { get; set; }

        public ePitLightStatus PitEntryLightStatus { get; set; }

        public ePitLightStatus PitExitLightStatus { get; set; }

        public eSessionTimeOfDayMode SessionTimeOfDayMode { get; set; }

        public double SessionStartTime { get; set; }

        public SessionStatusUIUpdateMessage () : base ("") { /*for serialization*/ }

        /// <summary>
        /// The argument order differs from the order of the property declarations: the three colour
        /// times come before aTrackStatus, and utcOffset comes before sessionLength. Several
        /// neighbours are doubles, for example aTimeOfDaySkewSeconds and aTimeOfDay or utcOffset
        /// and sessionLength, so a swapped pair compiles and silently exchanges values.
        /// </summary>
        public SessionStatusUIUpdateMessage (Guid aSessionID,
                                             string aSessionName,
                                             string aUserAppliedSessionName,
                                             double aSessionTime, 
                                             double aGreenTime, 
                                             double aYellowTime,
                                             double aRedTime,
                                             eTrackStatus aTrackStatus, 
                                             double aTimeRemaining,
                                             double aSecondsSinceLastStatusChange,
                                             double aSecondsSinceLastCarOnTrackMessage,
                                             double aTimeOfDaySkewSeconds,
                                             double aTimeOfDay,
                                             bool anEventBlockEnabled,
                                             double aLastYellowFlagStartTime,
                                             double aLastYellowFlagEndTime,
                                             int numberOfLapsRemaining, 
                                             double utcOffset,
                                             double sessionLength,
                                             eSessionType sessionType,
                                             ePitLightStatus pitEntryLightStatus,
                                             ePitLightStatus pitExitLightStatus,
                                             eSessionTimeOfDayMode sessionTimeOfDayMode,
                                             double sessionStartTime) : 
                                                base ("")
        {
            // Each argument is copied into its property with no validation, so negative times,
            // zero lengths or null names pass through unchanged.
            SessionID = aSessionID;
            SessionName = aSessionName;
            UserAppliedSessionName = aUserAppliedSessionName;
            SessionTime = aSessionTime;
            TrackStatus = aTrackStatus;
            TimeRemaining = aTimeRemaining;
            GreenTime = aGreenTime;
            YellowTime = aYellowTime;
            RedTime = aRedTime;
            SecondsSinceLastStatusChange = aSecondsSinceLastStatusChange;
            SecondsSinceLastCarOnTrackMessage = aSecondsSinceLastCarOnTrackMessage;
            TimeOfDaySkewSeconds = aTimeOfDaySkewSeconds;
            EventBlockEnabled = anEventBlockEnabled;
            TimeOfDay = aTimeOfDay;
            LastYellowFlagStartTime = aLastYellowFlagStartTime;
            LastYellowFlagEndTime = aLastYellowFlagEndTime;
            NumberOfLapsRemaining = numberOfLapsRemaining;
            UTCOffset = utcOffset;
            SessionLength = sessionLength;
            SessionType = sessionType;

            PitEntryLightStatus = pitEntryLightStatus;
            PitExitLightStatus = pitExitLightStatus;

            SessionTimeOfDayMode = sessionTimeOfDayMode;
            SessionStartTime = sessionStartTime;
        }

        public override IUIUpdateMessage Clone ()
        {
            // All 24 properties declared on this class are copied. A property added here must also
            // be added to the constructor and to this call, or copies will lose it.
            return new SessionStatusUIUpdateMessage  (SessionID, 
                                                      SessionName,
                                                      UserAppliedSessionName,
                                                      SessionTime, 
                                                      GreenTime, 
                                                      YellowTime, 
                                                      RedTime, 
                                                      TrackStatus, 
                                                      TimeRemaining,
                                                      SecondsSinceLastStatusChange,
                                                      SecondsSinceLastCarOnTrackMessage,
                                                      TimeOfDaySkewSeconds,
                                                      TimeOfDay,
                                                      EventBlockEnabled,
                                                      LastYellowFlagStartTime,
                                                      LastYellowFlagEndTime,
                                                      NumberOfLapsRemaining,
                                                      UTCOffset,
                                                      SessionLength,
                                                      SessionType,
                                                      PitEntryLightStatus,
                                                      PitExitLightStatus,
                                                      SessionTimeOfDayMode,
                                                      SessionStartTime);
        }
    }
