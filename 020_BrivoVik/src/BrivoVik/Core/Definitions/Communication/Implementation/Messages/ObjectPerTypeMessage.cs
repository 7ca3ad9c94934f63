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
        Corrected,
        ValidPointFromGPS,
        GPS,
        GpsAntennaValid,
        Valid,
        Location,
        Telemetry,
        NotLocatedSatellite,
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
