/*
 * Drives ClientSocket against a real loopback TcpListener and checks connecting, receiving,
 * sending, null trimming, reconnection, timeout, error retries and failure to connect. Each test
 * subscribes to the socket's events before ConnectToSocket, then waits through WaitFor or event
 * handles bounded by Wait, reading status changes from a queue that RecordStatuses fills from
 * ConnectionStatusChanged. Events can fire on other threads, so results are kept in concurrent
 * collections.
 */
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using BeldeVel.Core.NETStandard.Communication;
using Xunit;

namespace BeldeVel.Core.NETStandard.Communication.Tests;

public class ClientSocketTests
{
    private static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    private static TcpListener StartListener()
    {
        // Port 0 lets the system pick a free port; PortOf reads it back once the listener has
        // started.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        return listener;
    }

    private static int PortOf(TcpListener aListener) => ((IPEndPoint)aListener.LocalEndpoint).Port;

    private static void Send(TcpClient aClient, byte[] aData) => aClient.GetStream().Write(aData, 0, aData.Length);

    private static ConcurrentQueue<eSocketConnectionStatus> RecordStatuses(ClientSocket aSocket)
    {
        var statuses = new ConcurrentQueue<eSocketConnectionStatus>();
        aSocket.ConnectionStatusChanged += (s, e) => statuses.Enqueue(e.ConnectionStatus);
        return statuses;
    }

    private static void WaitFor(Func<bool> aCondition)
    {
        var end = DateTime.UtcNow + Wait;
        while (!aCondition())
        {
            // Fails the test once Wait has passed, checking again every 20 ms until then.
            Assert.True(DateTime.UtcNow < end, "timed out waiting");
            Thread.Sleep(20);
        }
    }

    [Fact]
    public void ClientSocketHandsOnWhatTheServerSendsAndTheLineBufferSplitsIt()
    {
        var listener = StartListener();
        // The later tests vary the constructor's values: the number set to 300 there acts as the
        // silence timeout, the true flag trims nulls, and the last value is the retry count.
        var socket = new ClientSocket(new SocketConnectionInformation("127.0.0.1", PortOf(listener), false), 5000, false, Encoding.UTF8, 0);
        var buffer = new StringReceiveBuffer("\r\n");
        var lines = new ConcurrentQueue<string>();
        var connected = new ManualResetEventSlim();
        socket.SocketConnectionCompleted += (s, e) => connected.Set();
        socket.HandleDataReceived += (s, data) =>
        {
            Assert.Same(socket, s);
            // Each chunk goes through one StringReceiveBuffer, which holds a partial line until
            // its "\r\n" arrives.
            foreach (var line in buffer.ReceiveData(Encoding.UTF8.GetString(data.ToArray()))) lines.Enqueue(line);
        };

        socket.ConnectToSocket();
        using var server = listener.AcceptTcpClient();
        Assert.True(connected.Wait(Wait));
        Assert.Equal(eSocketConnectionStatus.Connected, socket.ConnectionStatus);
        // ID is the host and port joined by a colon.
        Assert.Equal("127.0.0.1:" + PortOf(listener), socket.ID);
        // The second record is cut inside its first field, so only the buffer joining the two
        // chunks yields the whole "$A" line; the pause makes separate reads likely.
        Send(server, Encoding.UTF8.GetBytes("$F,14,\"00:12:45\"\r\n$A,\"1"));
        Thread.Sleep(100);
        Send(server, Encoding.UTF8.GetBytes("2\",\"52474\"\r\n"));
        WaitFor(() => lines.Count == 2);
        Assert.Equal(new[] { "$F,14,\"00:12:45\"", "$A,\"12\",\"52474\"" }, lines.ToArray());

        var reply = new byte[5];
        // SendData returns the number of bytes written, 5 for "hello".
        Assert.Equal(5, socket.SendData(Encoding.UTF8.GetBytes("hello")));
        Assert.Equal(5, server.GetStream().Read(reply, 0, 5));
        Assert.Equal("hello", Encoding.UTF8.GetString(reply));

        socket.EndConnection();
        listener.Stop();
        Assert.Equal(eSocketConnectionStatus.Closed, socket.ConnectionStatus);
    }

    [Fact]
    public void ReceivedTextIsDecodedWithTheSocketsEncodingAndNullsAreTrimmedWhenAsked()
    {
        var listener = StartListener();
        var info = new SocketConnectionInformation("127.0.0.1", PortOf(listener), false);
        var trimming = new ClientSocket(info, 5000, true, Encoding.GetEncoding(1252), 0);
        var keeping = new ClientSocket(info, 5000, false, Encoding.UTF8, 0);
        var trimmed = new ConcurrentQueue<string>();
        var kept = new ConcurrentQueue<string>();
        trimming.HandleDataReceived += (s, data) => trimmed.Enqueue(Encoding.UTF8.GetString(data.ToArray()));
        keeping.HandleDataReceived += (s, data) => kept.Enqueue(Encoding.UTF8.GetString(data.ToArray()));

        trimming.ConnectToSocket();
        using var first = listener.AcceptTcpClient();
        keeping.ConnectToSocket();
        using var second = listener.AcceptTcpClient();
        // The trimming socket drops the leading and trailing zero bytes, and byte 166 read as code
        // page 1252 becomes U+00A6, which the handler sees after UTF-8 decoding.
        Send(first, new byte[] { 0, (byte)'A', 166, (byte)'B', 0, 0 });
        Send(second, new byte[] { (byte)'A', 0 });
        WaitFor(() => trimmed.Count == 1 && kept.Count == 1);

        Assert.Equal("A\u00A6B", trimmed.Single());
        // Without trimming, the trailing zero stays, as a null character after the A.
        Assert.Equal("A\0", kept.Single());
        trimming.EndConnection();
        keeping.EndConnection();
        listener.Stop();
    }

    [Fact]
    public void AConnectionClosedByTheServerIsMadeAgain()
    {
        var listener = StartListener();
        var socket = new ClientSocket(new SocketConnectionInformation("127.0.0.1", PortOf(listener), false), 0, false, Encoding.UTF8, 0);
        var statuses = RecordStatuses(socket);
        var connections = 0;
        socket.SocketConnectionCompleted += (s, e) => Interlocked.Increment(ref connections);

        socket.ConnectToSocket();
        // The server closes the first connection at once; the socket reconnects by itself and the
        // second accept takes that new connection, so two completions are counted.
        listener.AcceptTcpClient().Close();
        using var again = listener.AcceptTcpClient();
        WaitFor(() => connections == 2);

        // Closed is among the recorded statuses, yet the final status is Connected again.
        Assert.Contains(eSocketConnectionStatus.Closed, statuses);
        Assert.Equal(eSocketConnectionStatus.Connected, socket.ConnectionStatus);
        socket.EndConnection();
        listener.Stop();
    }

    [Fact]
    public void SilenceLongerThanTheTimeoutCountsAsTimedOut()
    {
        var listener = StartListener();
        // A 300 ms timeout, and the accepted server side never sends anything.
        var socket = new ClientSocket(new SocketConnectionInformation("127.0.0.1", PortOf(listener), false), 300, false, Encoding.UTF8, 0);
        var statuses = RecordStatuses(socket);

        socket.ConnectToSocket();
        using var server = listener.AcceptTcpClient();
        WaitFor(() => statuses.Contains(eSocketConnectionStatus.TimedOut));

        socket.EndConnection();
        listener.Stop();
    }

    [Fact]
    public void ServerErrorsBeyondTheRetryAttemptsEndTheSocket()
    {
        var listener = StartListener();
        var socket = new ClientSocket(new SocketConnectionInformation("127.0.0.1", PortOf(listener), false), 0, false, Encoding.UTF8, 1);
        var statuses = RecordStatuses(socket);
        // A semaphore counts each completed connection, so the second wait needs a second
        // connection.
        var connected = new SemaphoreSlim(0);
        socket.SocketConnectionCompleted += (s, e) => connected.Release();

        socket.ConnectToSocket();
        using var first = listener.AcceptTcpClient();
        Assert.True(connected.Wait(Wait));
        // With one retry, the first error leads to WaitingForErrorRecovery and a new connection;
        // the second error leaves no attempts, and no further connection is pending.
        socket.HandleErrorFromServer("$ERROR,bad password");
        WaitFor(() => statuses.Contains(eSocketConnectionStatus.WaitingForErrorRecovery));
        using var second = listener.AcceptTcpClient();
        Assert.True(connected.Wait(Wait));
        socket.HandleErrorFromServer("$ERROR,bad password");
        WaitFor(() => socket.ConnectionStatus == eSocketConnectionStatus.ReconnectionAttemptsExhausted);

        Assert.False(listener.Pending());
        listener.Stop();
    }

    [Fact]
    public void NoServerGivesConnectionFailed()
    {
        var listener = StartListener();
        var port = PortOf(listener);
        // Stopping the listener leaves a port with nothing listening on it.
        listener.Stop();
        var socket = new ClientSocket(new SocketConnectionInformation("127.0.0.1", port, false), 2000, false, Encoding.UTF8, 0);
        var statuses = RecordStatuses(socket);

        socket.ConnectToSocket();
        WaitFor(() => statuses.Contains(eSocketConnectionStatus.ConnectionFailed));

        socket.EndConnection();
        // After EndConnection, SendData throws InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => socket.SendData(new byte[] { 1 }));
    }
}
