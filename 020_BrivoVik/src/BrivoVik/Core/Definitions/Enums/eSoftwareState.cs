namespace BrivoVik.Core.Definitions.Enums
{
    public enum eSoftwareState
    {
        Archive,
        Connecting,
        ConnectingToNetwork,
        eIsIdle,
        Idle,
        Instanciated,
        NotConnected,
        Replay,
        RunningReplay,
        SessionRecording,
        Simulation,
        New,
    }
}
