/*
 * Plain property classes for a timing page update and a per-driver tracking record, with no logic
 * except FullCarID. The root carries update metadata and up to three sessions. Each session is a
 * list of lines, one per car, holding gaps, driver, status flags, last lap, sectors and speeds.
 * Many values appear both as text and in a numeric form, as with SentTime and
 * SentTimeAsMilliseconds, RaceTime and RaceTimeAsMilliseconds, or LastLapTime's Value and
 * ValueAsTime. FOMDriver stands apart from this tree: it is built from identity strings, and its
 * mutable tracking fields start at preset defaults until callers set them.
 */
using System.Collections.Generic;

namespace BrivoVik.Core.CS.CommunicationInterfaces
{
    public class TimingDataPageUpdateRoot
    {
        public string State { get; set; }
        public Session PracticeSession { get; set; }
        public Session QualifyingSession { get; set; }
        public Session RaceSession { get; set; }
        public string SentTime { get; set; }
        /// <summary>
        /// Held as long, unlike the int RaceTimeAsMilliseconds on each line.
        /// </summary>
        public long SentTimeAsMilliseconds { get; set; }
        public string Series { get; set; }
        public bool SupportedSeries { get; set; }
        public string Session { get; set; }
        public string UpdateType { get; set; }
        public string DataWithheldAsText { get; set; }
        public bool DataWithheld { get; set; }
    }

    public class Session
    {
        public List<Line> Lines { get; set; }
    }

    public class Line
    {
        public string GapToLeader { get; set; }
        public Interval Interval { get; set; }
        /// <summary>
        /// An int here, while Driver.RacingNumber for the same line is a string.
        /// </summary>
        public int Number { get; set; }
        public Driver Driver { get; set; }
        public DriverStatus DriverStatus { get; set; }
        public string NumberOfLaps { get; set; }
        public string NumberOfPitStops { get; set; }
        public LastLapTime LastLapTime { get; set; }
        public string RaceTime { get; set; }
        public string CrossingTime { get; set; }
        public List<Sector> Sectors { get; set; }
        public List<Speed> Speeds { get; set; }
        /// <summary>
        /// An int holds milliseconds only up to about 24.8 days before it overflows.
        /// </summary>
        public int RaceTimeAsMilliseconds { get; set; }
        public bool ShowDifferences { get; set; }
    }

    public class Interval
    {
        public string ValueAsText { get; set; }
        public string Value { get; set; }
        public bool IsCatching { get; set; }
    }

    public class Driver
    {
        public string RacingNumber { get; set; }
        public string BroadcastName { get; set; }
        public string Surname { get; set; }
        public string TLA { get; set; }
    }

    public class DriverStatus
    {
        public bool Retired { get; set; }
        public bool InPit { get; set; }
        public bool PitOut { get; set; }
        public bool OutLap { get; set; }
        public bool Stopped { get; set; }
        public bool ChequeredFlag { get; set; }
        public bool RunningOnTrack { get; set; }
        public bool HasCrossedControlLine { get; set; }
    }

    public class LastLapTime
    {
        public string Value { get; set; }
        public bool OverallFastest { get; set; }
        public bool PersonalFastest { get; set; }
        public double ValueAsTime { get; set; }
    }

    public class Sector
    {
        public int Id { get; set; }
        public string Value { get; set; }
        public string Difference { get; set; }
        public bool IsValid { get; set; }
        public bool IsLatest { get; set; }
        public bool Stopped { get; set; }
        public bool OverallFastest { get; set; }
        public bool PersonalFastest { get; set; }
    }

    public class Speed
    {
        public string Id { get; set; }
        /// <summary>
        /// An integer value, whereas sector values are kept as strings.
        /// </summary>
        public int Value { get; set; }
        public string Difference { get; set; }
        public bool IsValid { get; set; }
        public bool OverallFastest { get; set; }
        public bool PersonalFastest { get; set; }
    }

    public class FOMDriver
    {
        /// <summary>
        /// Sets only the identity fields; InPit, CurrentCompound and the tracking fields keep their
        /// defaults.
        /// </summary>
        public FOMDriver(string carID, string classID, string broadcastName, string surname, string tla)
        {
            CarID = carID;
            ClassID = classID;
            DriverBroadcastName = broadcastName;
            DriverSurname = surname;
            TLA = tla;
        }

        public string CarID { get; set; }
        /// <summary>
        /// Joins CarID and TLA with an underscore: "7" and "ABC" give "7_ABC". A null TLA gives
        /// "7_".
        /// </summary>
        public string FullCarID { get { return CarID + "_" + TLA; } }

        public string TLA { get; set; }

        public string DriverSurname { get; set; }

        public string DriverBroadcastName { get; set; }

        public bool InPit { get; set; }

        public string ClassID { get; set; }

        public string CurrentCompound { get; set; }

        /// <summary>
        /// Starts at -1, as do LastSectorId and both crossing times, until a caller assigns a
        /// value.
        /// </summary>
        public int CurrentLapNumber { get; set; } = -1;

        public int LastSectorId { get; set; } = -1;

        public long LastCrossingTimeOfDay { get; set; } = -1;

        public long LastSFCrossingTimeOfDay { get; set; } = -1;

        /// <summary>
        /// Starts at double.MaxValue, so any real time compares as earlier than it until this is
        /// set.
        /// </summary>
        public double LastPitOutTime { get; set; } = double.MaxValue;
    }
}
