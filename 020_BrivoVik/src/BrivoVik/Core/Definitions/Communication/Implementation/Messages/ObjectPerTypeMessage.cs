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
        Corrected = 1 << 2,
        ValidPointFromGPS = 1 << 3,
        GPS = 1 << 4,
        GpsAntennaValid = 1 << 5,
        Valid = 1 << 6,
        Location = 1 << 7,
        Telemetry = 1 << 8,
        NotLocatedSatellite = 1 << 9,
    }
    public enum ePitCommitAction
    {
        PitInCommit,
        StartPitOut,
        EndPitOut,
        CommitPitIn,
        CommitPitOutBlend,
        CommitPitOutViaBlend,
        PitIn,
        INITIATE,
        BLEND,
        BlendOut,
        PitCommit,
        ReleaseBrake,
    }
}
