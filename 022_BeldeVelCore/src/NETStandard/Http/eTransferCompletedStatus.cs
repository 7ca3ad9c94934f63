namespace BeldeVel.Core.NETStandard.Http
{
    /// <summary>How a download ended.</summary>
    public enum eTransferCompletedStatus
    {
        Success,
        Cancelled,
        Errored,
    }
}
