namespace VALRAVIA.Fmsg.Messages
{
    /// <summary>
    /// A connection state carried as a message (FmsgStateMsg). No file names its values yet.
    /// </summary>
    public enum ConnectionState
    {
    }
}
