using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;

namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// ClientSocket over TLS: the connection is authenticated as client of the host named in the
/// connection information, and the bytes received are handed on as they arrive.
/// </summary>
public class SslTcpClient : ClientSocket
{
    public SslTcpClient(SocketConnectionInformation aConnectionInformation, int aTimeout, int anErrorRetryAttempts)
        : base(aConnectionInformation, aTimeout, false, Encoding.UTF8, anErrorRetryAttempts)
    {
    }

    protected override Stream OpenStream(TcpClient aClient)
    {
        var sslStream = new SslStream(aClient.GetStream(), false);
        sslStream.AuthenticateAsClient(ConnectionInformation.Host);
        return sslStream;
    }

    protected override ReadOnlyMemory<byte> ConvertReceivedData(Decoder aDecoder, byte[] aBuffer, int aCount)
    {
        var data = new byte[aCount];
        Array.Copy(aBuffer, data, aCount);
        return data;
    }
}
