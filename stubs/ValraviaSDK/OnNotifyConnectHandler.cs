// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
using ValraviaSDK.ValraviaSDKLibrary;

namespace ValraviaSDK.NotifyHandlers
{
    public delegate void OnNotifyConnectHandler(bool isConnected, MTA subject);
}
