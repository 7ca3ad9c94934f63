// Stand-in for the iRacing SDK wrapper (iRacingSdkWrapper.dll), which no package registry serves.
// The simulator shares its data through Windows shared memory only while it runs; this stand-in finds no
// simulator, so once started it raises no updates and has no telemetry values.
namespace iRacingSdkWrapper
{
    public class SdkWrapper
    {
        public bool IsRunning { get; private set; }

        public event EventHandler<TelemetryUpdatedEventArgs> TelemetryUpdated;
        public event EventHandler<SessionInfoUpdatedEventArgs> SessionInfoUpdated;

        public void Start()
        {
            IsRunning = true;
        }

        public void Stop()
        {
            IsRunning = false;
        }

        /// <summary>The named telemetry value, or null where the simulator offers none (here: always).</summary>
        public TelemetryValue<T> GetTelemetryValue<T>(string name) => null;

        public class TelemetryUpdatedEventArgs : EventArgs
        {
            public TelemetryUpdatedEventArgs(TelemetryInfo info, double time)
            {
                TelemetryInfo = info;
                UpdateTime = time;
            }

            public TelemetryInfo TelemetryInfo { get; }
            public double UpdateTime { get; }
        }

        public class SessionInfoUpdatedEventArgs : EventArgs
        {
            public SessionInfoUpdatedEventArgs(string sessionInfo, double time)
            {
                SessionInfo = new SessionInfo(sessionInfo, time);
                UpdateTime = time;
            }

            public SessionInfo SessionInfo { get; }
            public double UpdateTime { get; }
        }
    }
}
