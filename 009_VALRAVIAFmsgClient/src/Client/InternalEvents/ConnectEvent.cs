namespace VALRAVIA.Fmsg.Client.InternalEvents
{
    /// <summary>
    /// Asks the loop to open a connection to NetworkAddress:Port, over TLS when Encrypted.
    /// </summary>
    internal class ConnectEvent : IFmsgClientConnectionEvent
    {
        public ConnectEvent(string networkAddress, int port, bool encrypted)
        {
            NetworkAddress = networkAddress;
            Port = port;
            Encrypted = encrypted;
        }

        public string NetworkAddress { get; }
        public int Port { get; }
        public bool Encrypted { get; }
    }
}
