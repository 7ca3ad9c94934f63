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
        ConnectionNotPossible,
        Disabled,
        Disconnected,
        Initializing,
        Ok,
        PausedReplay,
        PreparingToRunReplay,
        RaceEditor,
        ReconnectFailure,
        Replay,
        ReplayCompleted,
        ReplayFailure,
        ReplayFinished,
        ReplayMultipleCham,
        Retrying,
        Simulation,
        Timeout,
        Waiting,
        // A running and a paused replay under the names the replay control and DataDistribution know.
        Playing = ConnectedAndRunning,
        ReplayRunning = ConnectedAndRunning,
        Paused = PausedReplay,
        Replay_Paused = PausedReplay,
        // The connection states as DataDistribution sets them, under the names the connection lamp
        // reads.
        Connecting = AttemptingToConnect,
        Reconnecting = AttemptingToReconnect,
        NotConnected = Disconnected,
        // A connection being set up, and a failed or lost one, as the connection lamp reads them.
        ConnectingToNetwork = AttemptingToConnect,
        ConnectionFailure = ReconnectFailure,
    }
}
