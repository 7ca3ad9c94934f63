/*
 * FullInitializationMode aliases Full (0), so LiveDataOnewayMode follows as 1, ResubscriptionMode
 * as 2 and Simple as 3.
 */
namespace GalveZa.Core.Definitions.Communication.Messages
{
    public enum eBrivoVikInitializationMode
    {
        Full,
        FullInitializationMode = Full,
        LiveDataOnewayMode,
        ResubscriptionMode,
        Simple,
    }
}
