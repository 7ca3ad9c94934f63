// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
// MTA: the connection to an X2 server. The X2 protocol is not served here, so a connect attempt reports the
// server as not accessible (through the notify handlers, on the SDK's message queue) and the containers stay empty.
using ValraviaSDK.NotifyHandlers;
using ValraviaSDK.Objects;

namespace ValraviaSDK.ValraviaSDKLibrary
{
    public class MTA
    {
        private readonly SDK _sdk;
        private readonly HashSet<MTAOBJECTDATA> _subscriptions = new HashSet<MTAOBJECTDATA>();

        internal MTA(SDK sdk)
        {
            _sdk = sdk;
        }

        public OnNotifyConnectHandler NotifyConnectHandlers { get; set; }
        public OnNotifyConnectionStateHandler NotifyConnectionStateHandlers { get; set; }

        public ObjectContainer<SystemSetup> SystemSetupContainer { get; } = new ObjectContainer<SystemSetup>();
        public ObjectContainer<Competitor> CompetitorContainer { get; } = new ObjectContainer<Competitor>();
        public ObjectContainer<Loop> LoopContainer { get; } = new ObjectContainer<Loop>();

        public void SubscribeToObjectData(MTAOBJECTDATA objectData)
        {
            _subscriptions.Add(objectData);
        }

        public bool Connect(string host, string userName, string password)
        {
            _sdk.Post(() => NotifyConnectionStateHandlers?.Invoke(CONNECTIONSTATE.CONNECTIONSTATE_SERVER_NOT_ACCESSIBLE, this));
            _sdk.Post(() => NotifyConnectHandlers?.Invoke(false, this));
            return false;
        }

        public DateTime GetUTCTimeAsDateTime() => DateTime.UtcNow;

        public DateTime GetLocalTimeAsDateTime() => DateTime.Now;

        public EventData CreateEventDataLive() => new EventData(this, null);

        public EventData CreateEventDataLiveWithResend(DateTime fromUtc) => new EventData(this, fromUtc);
    }
}
