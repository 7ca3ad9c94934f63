// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
using VALRAVIA.Fmsg.Logging;
using VALRAVIA.RIS.Networking;

namespace VALRAVIA.RIS.Sdk
{
    public static class RisServerSdkFactory
    {
        /// <summary>A new SDK on its own RisConnection; a null logger logs nothing.</summary>
        public static IRisServerSdk Create(ILogger logger) => new RisServerSdk(new RisConnection(logger));
    }
}
