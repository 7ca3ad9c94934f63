namespace BrivoVik.Core.Definitions.Enums
{
    public enum eSoftwareState
    {
        Archive,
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
        // A live connection (starting, connected, lost or failed) under the name the toolbar knows.
        Connecting = Simulation,
        ConnectingToNetwork = Simulation,
    }
}
