/*
 * Data shapes for session updates: lists of sessions, session results and session competitors.
 * Each list carries its items and optional reinit information, and each item carries an IsDelete
 * flag, so one update shape can both add and remove entries. Session lists are keyed by a meeting
 * ID, while result and competitor lists are keyed by a session ID. Session nests its own state,
 * type and finish-type enums and small detail classes.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// Items holds the entries and Reinit holds a part number and a part count. Neither is initialised,
/// so both stay null until set, and nothing here checks the part number against the count.
/// </summary>
public abstract class ListBase<T>
{
    public ReinitInfo Reinit { get; set; }

    public List<T> Items { get; set; }
}

public class ReinitInfo
{
    public int ReinitPartNumber { get; set; }

    public int ReinitPartsCount { get; set; }
}

/// <summary>
/// The constraint limits items to SessionItemBase, so every entry in a result or competitor list
/// carries IsDelete.
/// </summary>
public abstract class SessionListBase<T> : ListBase<T> where T : SessionItemBase
{
    public Guid SessionId { get; set; }
}

public abstract class SessionItemBase
{
    /// <summary> <c>true</c> when this item should be removed from the session otherwise <c>false</c> </summary>
    public bool IsDelete { get; set; }
}

#region Session

/// <summary>
/// Derives from ListBase directly rather than from SessionListBase, so it has no SessionId and is
/// identified by MeetingId instead.
/// </summary>
public class SessionList : ListBase<Session>
{
    public Guid MeetingId { get; set; }
}

public class Session : SessionItemBase
{
    public string Id { get; set; }

    public string Name { get; set; }

    public SessionState State { get; set; }

    public SessionType Type { get; set; }

    public string SerieName { get; set; }

    public DateTimeOffset EstimatedStartTime { get; set; }

    public RoundFinishType FinishType { get; set; }

    public TimeSpan EstimatedDuration { get; set; }

    public ActiveSessionDetail Active { get; set; }

    /// <summary>
    /// Nullable, so a session with no lap count leaves this null rather than 0.
    /// </summary>
    public int? NumLaps { get; set; }

    public string TrackName { get; set; }

    public List<Loop> Loops { get; set; }

    public List<MarshalSector> MarshalSectors { get; set; }

    public List<MarshallingPosition> MarshallingPositions { get; set; }

    public List<SessionClass> Classes { get; set; }

    public List<PitWindow> PitWindows { get; set; }

    /// <summary>
    /// None is value 0, which is what a Session gets when its state is never set.
    /// </summary>
    public enum SessionState
    {
        None,
        Active,
        Finished,
        Scheduled,
        Running,
    }

    public enum SessionType
    {
        Training,
        Race,
        Practice,
    }

    /// <summary>
    /// The first four members have explicit values 0 to 3, and the rest continue from there, so
    /// Timed is 4 and LapCountAndOrTime is 7.
    /// </summary>
    public enum RoundFinishType
    {
        Time = 0,
        NumLaps = 1,
        TimeOrNumLaps = 2,
        TimeAndNumLaps = 3,
        Timed,
        MaximumLapAndTimeExpires,
        LapCountAndLeader,
        LapCountAndOrTime,
    }

    public class ActiveSessionDetail
    {
        /// <summary>
        /// Both fields are nullable, so an active session can report a remaining time, an end time,
        /// both or neither.
        /// </summary>
        public TimeSpan? RemainingTime { get; set; }

        public DateTime? EndTime { get; set; }
    }

    public class SessionClass
    {
        public string Id { get; set; }

        public string Name { get; set; }
    }

    public class PitWindow
    {
        public TimeSpan RaceTimeStart { get; set; }

        public TimeSpan RaceTimeEnd { get; set; }
    }
}

public class Loop
{
    public string Id { get; set; }

    public double Distance { get; set; }
}

public class MarshallingPosition
{
    public string Id { get; set; }

    public double Latitude { get; set; }

    public double Longitude { get; set; }
}

public class MarshalSector
{
    public string Id { get; set; }

    public string EnterId { get; set; }

    public string LeaveId { get; set; }
}
#endregion

#region Result
public class SessionResultList : SessionListBase<SessionResult> { }

public class SessionResult : SessionItemBase
{
    public string CategoryId { get; set; }

    public TimeSpan? IdealLapTime { get; set; }
}
#endregion

#region competitor
public class SessionCompetitorList : SessionListBase<SessionCompetitor> { }
#endregion
