// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
using ValraviaSDK.Objects;

namespace ValraviaSDK.ValraviaSDKLibrary
{
    public class PassingContainer : ObjectContainer<Passing>
    {
        public Action<MDP_NOTIFY_TYPE, List<Passing>, EventData> NotifyHandlers { get; set; }
    }
}
