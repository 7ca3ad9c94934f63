namespace GalveZa.Core.Definitions.Communication.Messages
{
    public enum eBrivoVikInitializationMode
    {
        Full,
        FullInitializationMode,
        LiveDataOnewayMode,
        ResubscriptionMode,
        Simple,
    }
}
