using System;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages
{
    /// <summary>
    /// These are bit flags: All is 3, so test membership with HasFlag or a mask rather than with
    /// ==.
    /// </summary>
    [Flags]
    public enum eGpsPointValidity
    {
        None = 0,
        TrackPosition = 1 << 0,
        LiveTelemetry = 1 << 1,
        All = TrackPosition | LiveTelemetry,
        // Names the readers and senders use for the same three meanings: a position to place the
        // car (maps, off-track, crossing order), a telemetry sample (speed trace, exporter's bit 2),
        // or both.
        GPS = TrackPosition,
        ValidPointFromGPS = TrackPosition,
        GpsAntennaValid = TrackPosition,
        Location = TrackPosition,
        Corrected = LiveTelemetry,
        Telemetry = LiveTelemetry,
        NotLocatedSatellite = LiveTelemetry,
        Valid = All,
    }
    public enum ePitCommitAction
    {
        PitInCommit,
        StartPitOut,
        EndPitOut,
        CommitPitIn,
        CommitPitOutBlend,
        CommitPitOutViaBlend,
        // The feeds' pit-in commit line, pit out into the blend and the blend line, under the names
        // the track map reads.
        INITIATE = CommitPitIn,
        PitCommit = CommitPitIn,
        PitIn = CommitPitIn,
        BlendOut = CommitPitOutBlend,
        ReleaseBrake = CommitPitOutViaBlend,
        BLEND = CommitPitOutViaBlend,
    }
}
