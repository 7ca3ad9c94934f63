// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
using VALRAVIA.RIS.Networking;

namespace VALRAVIA.RIS.Sdk
{
    public interface IRisServerSdk : IDisposable
    {
        event EventHandler<RisConnectionStateChangedEventArgs> ConnectionStateChanged;

        RisConnectionState ConnectionState { get; }

        Management Management { get; }

        Task ConnectAsync(string networkAddress, string username, string password, EncryptionMethod encryptionMethod, ClientInformation information);

        void Disconnect();
    }
}
