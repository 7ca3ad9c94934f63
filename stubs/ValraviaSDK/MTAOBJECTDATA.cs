// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.ValraviaSDKLibrary
{
    public enum MTAOBJECTDATA
    {
        MTAOBJECTDATA_SYSTEM_SETUP,
        MTAOBJECTDATA_LOOP,
        MTAOBJECTDATA_COMPETITOR,
        MTAOBJECTDATA_SESSION_COMMANDS_STATUS,
    }
}
