/*
 * Tests RisConnection against LoginServer, a one-client TCP server on loopback that runs on a
 * background task. The server accepts one client, reads one frame, asserts that it is a RisRequest
 * and parses the LoginCommand carried in its Message. It then sends back the message that the
 * test's reply function builds and runs an optional callback that can write further frames. A
 * frame is a 4-byte big-endian length, a 4-byte type-name length, the UTF-8 type name and the
 * protobuf payload. The tests cover login and streaming, unknown message types, a non-matching
 * reply before the login reply, a refused login, sending before login and address parsing.
 */
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Google.Protobuf;
using VALRAVIA.Fmsg.Logging;
using VALRAVIA.RIS.Networking;
using VALRAVIA.RIS.Protocol.v1;
using Xunit;

namespace VALRAVIA.RIS.Networking.Tests
{
    public class RisConnectionTests
    {
        /// <summary>
        /// A one-client RIS server on 127.0.0.1: reads the login request frame and answers it with
        /// the reply that the given function makes from the request.
        /// </summary>
        private sealed class LoginServer : IDisposable
        {
            /// <summary>
            /// Port 0 lets the OS choose a free port; Address reads the actual port back after
            /// Start.
            /// </summary>
            private readonly TcpListener _Listener = new TcpListener(IPAddress.Loopback, 0);
            private readonly Task _Serving;
            private TcpClient _Client;

            public LoginServer(Func<RisRequest, IMessage> reply, Action<Stream> then = null)
            {
                _Listener.Start();
                // The server runs on its own task so it can answer while Connect blocks the test
                // thread. Assertions inside the task fault _Serving and surface only when
                // WaitServed waits on it.
                _Serving = Task.Run(() =>
                {
                    _Client = _Listener.AcceptTcpClient();
                    var stream = _Client.GetStream();
                    var (type, payload) = ReadFrame(stream);
                    Assert.Equal("VALRAVIA.RIS.Protocol.v1.RisRequest", type);
                    Request = RisRequest.Parser.ParseFrom(payload);
                    // The login is parsed from the request's Message bytes whatever the request's
                    // MessageType says; the first test checks MessageType separately.
                    Login = LoginCommand.Parser.ParseFrom(Request.Message);
                    var answer = reply(Request);
                    WriteFrame(stream, answer.GetType().FullName, answer.ToByteArray());
                    then?.Invoke(stream);
                });
            }

            public string Address => "127.0.0.1:" + ((IPEndPoint)_Listener.LocalEndpoint).Port;
            public RisRequest Request { get; private set; }
            public LoginCommand Login { get; private set; }

            /// <summary>
            /// Wait returns false after 10 s, which turns a silent server into a failed assertion
            /// with a message.
            /// </summary>
            public void WaitServed() => Assert.True(_Serving.Wait(10000), "the server did not answer");

            private static (string, byte[]) ReadFrame(Stream stream)
            {
                // The length prefix counts everything after itself: the 4 bytes of type length,
                // the type name and the payload, as WriteFrame computes it.
                var length = ReadInt32(ReadBytes(stream, 4));
                var body = ReadBytes(stream, length);
                var typeLength = ReadInt32(body);
                // For example, type "AB" with a 3-byte payload has a prefix of 9. The body is
                // 0,0,0,2,'A','B' and three payload bytes; typeLength is 2, the name starts at
                // offset 4 and the payload at offset 6.
                return (Encoding.UTF8.GetString(body, 4, typeLength), body.Skip(4 + typeLength).ToArray());
            }

            internal static void WriteFrame(Stream stream, string type, byte[] payload)
            {
                var typeBytes = Encoding.UTF8.GetBytes(type);
                var frame = Int32Bytes(4 + typeBytes.Length + payload.Length).Concat(Int32Bytes(typeBytes.Length))
                    .Concat(typeBytes).Concat(payload).ToArray();
                stream.Write(frame, 0, frame.Length);
            }

            private static byte[] ReadBytes(Stream stream, int count)
            {
                var buffer = new byte[count];
                // Read may return fewer bytes than asked, so it loops until count bytes arrive. A
                // return of 0 means the peer closed the stream and becomes EndOfStreamException.
                for (int read = 0; read < count;)
                {
                    var n = stream.Read(buffer, read, count - read);
                    if (n == 0) throw new EndOfStreamException();
                    read += n;
                }
                return buffer;
            }

            /// <summary>
            /// Big-endian, most significant byte first. For example, bytes 00 00 01 02 give 258.
            /// </summary>
            private static int ReadInt32(byte[] b) => (b[0] << 24) | (b[1] << 16) | (b[2] << 8) | b[3];

            private static byte[] Int32Bytes(int v) => new[] { (byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v };

            public void Dispose()
            {
                // _Client is null if no client was ever accepted.
                _Client?.Close();
                _Listener.Stop();
            }
        }

        /// <summary>
        /// The name "BrivoVik" is the ClientName the first test expects in the LoginCommand.
        /// </summary>
        private static ClientInformation Client() => new ClientInformation { Name = "BrivoVik", Description = "tests" };

        [Fact]
        public void Connect_LogsInWithProtobufLoginAndStreamsAfterTheReply()
        {
            // The reply echoes the request's ConversationId, so it matches the login.
            using (var server = new LoginServer(request => new CommandResponse { ConversationId = request.ConversationId }))
            using (var connection = new RisConnection(new NoOpLogger()))
            {
                connection.Connect(server.Address, "user", "secret", EncryptionMethod.None, Client());
                server.WaitServed();

                Assert.Equal(RisConnectionState.Streaming, connection.ConnectionState);
                Assert.Equal("VALRAVIA.RIS.Protocol.v1.LoginCommand", server.Request.MessageType);
                Assert.Equal("user", server.Login.Username);
                Assert.Equal("secret", server.Login.Password);
                Assert.Equal("BrivoVik", server.Login.ClientName);

                connection.Disconnect();
                Assert.Equal(RisConnectionState.Disconnected, connection.ConnectionState);
            }
        }

        [Fact]
        public void Streaming_AMessageThatCannotBeHandled_DoesNotStopLaterMessages()
        {
            using (var server = new LoginServer(request => new CommandResponse { ConversationId = request.ConversationId }, stream =>
            {
                // An unknown type with an empty payload is sent before a valid CommandResponse.
                LoginServer.WriteFrame(stream, "VALRAVIA.RIS.Protocol.v1.NotKnownHere", new byte[0]);
                LoginServer.WriteFrame(stream, typeof(CommandResponse).FullName, new CommandResponse { ConversationId = "later" }.ToByteArray());
            }))
            using (var connection = new RisConnection(new NoOpLogger()))
            {
                var received = new TaskCompletionSource<IMessage>();
                // TrySetResult keeps only the first message raised, so "later" arriving shows that
                // the unknown frame raised nothing and did not end the stream.
                connection.MessageReceived += (_, message) => received.TrySetResult(message);
                connection.Connect(server.Address, "user", "secret", EncryptionMethod.None, Client());

                Assert.True(received.Task.Wait(5000));
                Assert.Equal("later", ((CommandResponse)received.Task.Result).ConversationId);
            }
        }

        [Fact]
        public void Connect_AnotherMessageBeforeTheLoginReply_StillStreams()
        {
            string loginId = null;
            // The first reply carries ConversationId "other". The callback then sends the real
            // reply with the login's id, which is already captured because the reply function runs
            // before the callback on the server task. Reaching Streaming shows that Connect waited
            // past the non-matching message.
            using (var server = new LoginServer(request => { loginId = request.ConversationId; return new CommandResponse { ConversationId = "other" }; },
                stream => LoginServer.WriteFrame(stream, typeof(CommandResponse).FullName, new CommandResponse { ConversationId = loginId }.ToByteArray())))
            using (var connection = new RisConnection(new NoOpLogger()))
            {
                connection.Connect(server.Address, "user", "secret", EncryptionMethod.None, Client());

                Assert.Equal(RisConnectionState.Streaming, connection.ConnectionState);
            }
        }

        [Fact]
        public void Connect_RefusedLogin_FailsAuthentication()
        {
            using (var server = new LoginServer(request => new ExceptionResponse()))
            using (var connection = new RisConnection(new NoOpLogger()))
            {
                var ex = Assert.Throws<NetworkingException>(() =>
                    connection.Connect(server.Address, "user", "wrong", EncryptionMethod.None, Client()));

                // The outer NotConnectedOrAuthenticated error wraps an inner AuthenticationFailed
                // error, and the state records the failure.
                Assert.Equal(ErrorCodes.NotConnectedOrAuthenticated, ex.Code);
                Assert.Equal(ErrorCodes.AuthenticationFailed, ((NetworkingException)ex.InnerException).Code);
                Assert.Equal(RisConnectionState.AuthenticationFailed, connection.ConnectionState);
            }
        }

        [Fact]
        public void SendMsg_BeforeLogin_IsRefused()
        {
            using (var connection = new RisConnection(new NoOpLogger()))
            {
                // No Connect is made at all, so the connection has never logged in.
                var ex = Assert.Throws<NetworkingException>(() => connection.SendMsg(new LoginCommand()));
                Assert.Equal(ErrorCodes.NotConnectedOrAuthenticated, ex.Code);
            }
        }

        [Theory]
        [InlineData("localhost", "localhost", 0)]
        [InlineData("localhost:4000", "localhost", 4000)]
        [InlineData("127.0.0.1:4001", "localhost", 4001)]
        [InlineData("risserver:23", "risserver", 23)]
        [InlineData("127.0.0.2", "127.0.0.2", 0)]
        [InlineData("[::1]:4002", "::1", 4002)]
        public void NetworkAddressParser_SplitsHostAndPort(string text, string address, int port)
        {
            var parsed = new NetworkAddressParser(text);
            Assert.Equal(address, parsed.Address);
            Assert.Equal(port, parsed.Port);
        }
    }
}
