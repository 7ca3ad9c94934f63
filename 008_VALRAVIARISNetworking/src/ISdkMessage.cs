namespace VALRAVIA.RIS.Networking
{
    /// <summary>
    /// Marks what the networking layer passes on as one message: a received frame (FmsgRecvMsg)
    /// or a connection state change (FmsgStateMsg).
    /// </summary>
    internal interface ISdkMessage
    {
    }
}
