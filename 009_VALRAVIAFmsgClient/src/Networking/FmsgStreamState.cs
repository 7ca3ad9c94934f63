namespace VALRAVIA.Fmsg.Networking
{
    /// <summary>
    /// The states an IFmsgStream reports through StateChanged.
    /// </summary>
    public enum FmsgStreamState
    {
        Idle,
        Connecting,
        Authenticating,
        Connected,
        Disconnecting,
        Disconnected,
        DisconnectedEndPoint,
        Error
    }
}
