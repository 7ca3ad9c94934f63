namespace VALRAVIA.Fmsg.Client.InternalEvents
{
    /// <summary>
    /// An event queued for the FmsgClientConnection loop thread; its runtime type picks the handler.
    /// </summary>
    internal interface IFmsgClientConnectionEvent
    {
    }
}
