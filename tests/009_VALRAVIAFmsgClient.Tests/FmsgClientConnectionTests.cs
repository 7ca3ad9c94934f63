/*
 * Tests FmsgClientConnection against raw TCP listeners on loopback, using the same
 * length-prefixed, big-endian framing helpers as the RIS tests. One test serves frames around a
 * heartbeat probe and checks that the echoed probe is consumed while the other frames reach the
 * receive calls. Another connects to a port nothing listens on and disconnects while the connect
 * keeps retrying. The last closes the server side under a pending receive and checks the resulting
 * errors and state.
 */
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using VALRAVIA.Fmsg.Client;
using VALRAVIA.Fmsg.Protocol;
using Xunit;

namespace VALRAVIA.Fmsg.Client.Tests
{
    public class FmsgClientConnectionTests
    {
        private static (string, byte[]) ReadFrame(Stream stream)
        {
            var length = ReadInt32(ReadBytes(stream, 4));
            var body = ReadBytes(stream, length);
            var typeLength = ReadInt32(body);
            return (Encoding.UTF8.GetString(body, 4, typeLength), body.Skip(4 + typeLength).ToArray());
        }

        private static void WriteFrame(Stream stream, string type, byte[] payload)
        {
            var typeBytes = Encoding.UTF8.GetBytes(type);
            var frame = Int32Bytes(4 + typeBytes.Length + payload.Length).Concat(Int32Bytes(typeBytes.Length))
                .Concat(typeBytes).Concat(payload).ToArray();
            stream.Write(frame, 0, frame.Length);
        }

        private static byte[] ReadBytes(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0; read < count;)
            {
                var n = stream.Read(buffer, read, count - read);
                if (n == 0) throw new EndOfStreamException();
                read += n;
            }
            return buffer;
        }

        private static int ReadInt32(byte[] b) => (b[0] << 24) | (b[1] << 16) | (b[2] << 8) | b[3];

        private static byte[] Int32Bytes(int v) => new[] { (byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v };

        [Fact]
        public void HeartbeatReplies_AreConsumed_OtherMessagesReachReceiveMsg()
        {
            // Port 0 lets the OS choose the port, which the client reads from LocalEndpoint.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            // The server task returns the accepted client, to be closed at the end, and the
            // probe's type name, to be asserted.
            var serving = Task.Run(() =>
            {
                var client = listener.AcceptTcpClient();
                var stream = client.GetStream();
                WriteFrame(stream, "first", new byte[] { 1 });
                // The first probe comes 5 s after connecting; it is sent back unchanged.
                var (type, payload) = ReadFrame(stream);
                WriteFrame(stream, type, payload);
                WriteFrame(stream, "second", new byte[] { 2 });
                return (client, type);
            });

            using (var connection = new FmsgClientConnection())
            {
                connection.Connect("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
                Assert.Equal(FmsgClientConnectionState.Connected, connection.ClientConnectionState);

                Assert.Equal("first", connection.ReceiveMsg().PayloadType);
                // "second" is only sent after the probe, which comes 5 s after connecting, so the
                // 15 s wait leaves room for it.
                var second = connection.ReceiveMsgAsync();
                Assert.True(second.Wait(15000));
                Assert.Equal("second", second.Result.PayloadType);
                Assert.Equal(new byte[] { 2 }, second.Result.Payload);
                // serving.Result blocks until the server task has finished. Item2 must be the
                // heartbeat type, showing that the probe was a FmsgHeartBeat.
                Assert.Equal(typeof(FmsgHeartBeat).FullName, serving.Result.Item2);
                Assert.Equal(FmsgClientConnectionState.Connected, connection.ClientConnectionState);
            }
            serving.Result.Item1.Close();
            listener.Stop();
        }

        [Fact]
        public void Disconnect_WhileConnectRetries_EndsTheWaitingConnect()
        {
            // Nothing listens on the port, so each connect attempt fails and is retried.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            using (var connection = new FmsgClientConnection())
            {
                var connect = connection.ConnectAsync("127.0.0.1", port);
                // Waiting for the Connecting state makes Disconnect land during the retries rather
                // than before the connect starts.
                Assert.True(SpinWait.SpinUntil(() => connection.ClientConnectionState == FmsgClientConnectionState.Connecting, 5000));
                connection.Disconnect();

                // The connect task must finish within 5 s once Disconnect is called and leave the
                // state Disconnected.
                Assert.True(connect.Wait(5000));
                Assert.Equal(FmsgClientConnectionState.Disconnected, connection.ClientConnectionState);
            }
        }

        [Fact]
        public void EndPointClosing_DisconnectsAndEndsPendingReceive()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            // The accept is started before Connect; accepted.Result below blocks until the
            // client's connection is accepted.
            var accepted = listener.AcceptTcpClientAsync();

            using (var connection = new FmsgClientConnection())
            {
                connection.Connect("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
                // The receive is started before the server side closes, so it is pending when the
                // end point goes away.
                var receive = connection.ReceiveMsgAsync();
                accepted.Result.Close();

                // Wait wraps the task's InvalidOperationException in an AggregateException.
                var ex = Assert.Throws<AggregateException>(() => receive.Wait(10000));
                Assert.IsType<InvalidOperationException>(ex.InnerException);
                Assert.Equal(FmsgClientConnectionState.DisconnectedByEndPoint, connection.ClientConnectionState);
                // After the end point has closed, a synchronous ReceiveMsg also throws
                // InvalidOperationException.
                Assert.Throws<InvalidOperationException>(() => connection.ReceiveMsg());
            }
            listener.Stop();
        }
    }
}
