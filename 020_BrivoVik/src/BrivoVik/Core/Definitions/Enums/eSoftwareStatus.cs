namespace BrivoVik.Core.Definitions.Enums
{
    public enum eSoftwareStatus
    {
        AttemptingToConnect,
        AttemptingToReconnect,
        CommandFailure,
        CompetitorEditor,
        Connected,
        ConnectedAndRunning,
        ConnectingToNetwork,
        ConnectionFailure,
        ConnectionNotPossible,
        Disabled,
        Disconnected,
        Initializing,
        Ok,
        Paused,
        PausedReplay,
        Playing,
        PreparingToRunReplay,
        RaceEditor,
        ReconnectFailure,
        Replay,
        Replay_Paused,
        ReplayCompleted,
        ReplayFailure,
        ReplayFinished,
        ReplayMultipleCham,
        ReplayRunning,
        Retrying,
        Simulation,
        Timeout,
        Waiting,
        // The connection states as DataDistribution sets them, under the names the connection lamp
        // reads.
        Connecting = AttemptingToConnect,
        Reconnecting = AttemptingToReconnect,
        NotConnected = Disconnected,
    }
}
