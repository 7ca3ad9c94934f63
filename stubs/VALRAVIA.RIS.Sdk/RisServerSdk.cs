// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
// The SDK's connection is part 008's RisConnection (connect, login, state changes, disconnect).
using VALRAVIA.RIS.Networking;

namespace VALRAVIA.RIS.Sdk
{
    public class RisServerSdk : IRisServerSdk
    {
        private readonly RisConnection _connection;

        public RisServerSdk(RisConnection connection)
        {
            _connection = connection;
            _connection.StateChanged += (sender, e) => ConnectionStateChanged?.Invoke(this, e);
            Management = new Management(this);
        }

        public event EventHandler<RisConnectionStateChangedEventArgs> ConnectionStateChanged;

        // The SDK reports every failure as Faulted; the connection tells its three apart.
        public RisConnectionState ConnectionState =>
            _connection.ConnectionState == RisConnectionState.AuthenticationFailed || _connection.ConnectionState == RisConnectionState.ConnectionLost
                ? RisConnectionState.Faulted : _connection.ConnectionState;

        public Management Management { get; }

        public Task ConnectAsync(string networkAddress, string username, string password, EncryptionMethod encryptionMethod, ClientInformation information) =>
            _connection.ConnectAsync(networkAddress, username, password, encryptionMethod, information ?? new ClientInformation());

        public void Disconnect() => _connection.Disconnect();

        public void Dispose() => _connection.Dispose();
    }
}
