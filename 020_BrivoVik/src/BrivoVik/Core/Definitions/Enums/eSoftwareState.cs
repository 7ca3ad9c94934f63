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
        SessionRecording,
        Simulation,
        New,
        // A replay under the name the main window's toolbar knows.
        RunningReplay = Replay,
    }
}
