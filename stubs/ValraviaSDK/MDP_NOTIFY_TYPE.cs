// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.ValraviaSDKLibrary
{
    public enum MDP_NOTIFY_TYPE
    {
        MDP_NOTIFY_SELECT,
        MDP_NOTIFY_INSERT,
        MDP_NOTIFY_UPDATE,
        MDP_NOTIFY_DELETE,
    }
}
