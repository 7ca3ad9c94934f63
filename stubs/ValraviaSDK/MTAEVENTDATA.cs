// Stand-in for the Valravia X2 vendor SDK (ValraviaSDK.dll), which no package registry serves.
namespace ValraviaSDK.ValraviaSDKLibrary
{
    public enum MTAEVENTDATA
    {
        MTAEVENTDATA_PASSING,
    }
}
