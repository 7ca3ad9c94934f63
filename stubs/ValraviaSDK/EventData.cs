// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
// EventData: the live event data of an MTA (passings), optionally resent from a start time.
namespace ValraviaSDK.ValraviaSDKLibrary
{
    public class EventData
    {
        private readonly HashSet<MTAEVENTDATA> _subscriptions = new HashSet<MTAEVENTDATA>();

        internal EventData(MTA mta, DateTime? resendFromUtc)
        {
            _mta = mta;
            _resendFromUtc = resendFromUtc;
        }

        private readonly MTA _mta;
        private readonly DateTime? _resendFromUtc;

        public PassingContainer PassingContainer { get; } = new PassingContainer();

        public void SubscribeToEventData(MTAEVENTDATA eventData, uint maxCount, bool onlyNew)
        {
            _subscriptions.Add(eventData);
        }
    }
}
