/*
 * Runs ServerSocket on a free loopback port and drives it with TcpClients to check connection,
 * receipt and disconnection events, sending to one or several clients, heartbeats, the client
 * limit, the per-client queue limit and a busy port. Events are gathered in BlockingCollections so
 * the test thread can wait for them with TryTake and the Wait timeout.
 */
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using BeldeVel.Core.NETStandard;
using BeldeVel.Core.NETStandard.Communication;
using Xunit;

namespace BeldeVel.Core.NETStandard.Communication.Tests;

public class ServerSocketTests
{
    private static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

    private static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    /// <summary>
    /// Read can return fewer bytes than asked, so the loop keeps reading until aLength bytes have
    /// arrived.
    /// </summary>
    private static string ReadText(TcpClient aClient, int aLength)
    {
        var data = new byte[aLength];
        var read = 0;
        aClient.ReceiveTimeout = 10000;
        while (read < aLength) read += aClient.GetStream().Read(data, read, aLength - read);
        return Encoding.UTF8.GetString(data);
    }

    [Fact]
    public void ServerSocketAcceptsAClientGetsItsDataAndSendsToIt()
    {
        var port = FreePort();
        // The other tests change the fifth value to 10 to test the queue limit and the sixth to 1
        // to test the client limit; 1000000 and 100 keep both out of the way here.
        var server = new ServerSocket(port, null, false, null, 1000000, 100, 100);
        var connected = new BlockingCollection<Guid>();
        var received = new BlockingCollection<(Guid, string)>();
        var disconnected = new BlockingCollection<Guid>();
        server.ClientConnected += (s, e) => connected.Add(e.ClientId);
        server.MessageReceived += (s, e) => received.Add((e.ClientId, Encoding.UTF8.GetString(e.Message.ToArray())));
        server.ClientDisconnected += (s, e) => disconnected.Add(e.ClientId);
        Assert.True(server.StartServer());

        using (var client = new TcpClient("127.0.0.1", port))
        {
            Assert.True(connected.TryTake(out var clientId, Wait));
            // 15 is the byte length of the ASCII text; it arrives whole, end marker included.
            client.GetStream().Write(Encoding.UTF8.GetBytes("{\"auth\":1}<EOM>"), 0, 15);
            Assert.True(received.TryTake(out var message, Wait));
            Assert.Equal((clientId, "{\"auth\":1}<EOM>"), message);

            server.SendData(new ReadOnlyMemoryOwner<byte>(Encoding.UTF8.GetBytes("one")), clientId);
            // The list also holds an unknown ID, yet the real client still gets both sends, in
            // order, as "onetwo".
            server.SendData(new ReadOnlyMemoryOwner<byte>(Encoding.UTF8.GetBytes("two")), new List<Guid> { clientId, Guid.NewGuid() });
            Assert.Equal("onetwo", ReadText(client, 6));

            client.Close();
            // Closing the client raises ClientDisconnected with the same ID that ClientConnected
            // gave.
            Assert.True(disconnected.TryTake(out var goneId, Wait));
            Assert.Equal(clientId, goneId);
        }
    }

    [Fact]
    public void EveryClientGetsItsOwnHeartbeat()
    {
        var port = FreePort();
        var server = new ServerSocket(port, new HeartbeatConfiguration(100, id => Encoding.UTF8.GetBytes("HB")), false, null, 1000000, 100, 100);
        Assert.True(server.StartServer());

        using var client = new TcpClient("127.0.0.1", port);
        // With a 100 ms beat and "HB" as payload, four bytes mean two beats reached this client.
        Assert.Equal("HBHB", ReadText(client, 4));
    }

    [Fact]
    public void ClientsBeyondTheLimitAreClosedOnAccept()
    {
        var port = FreePort();
        var server = new ServerSocket(port, null, false, null, 1000000, 1, 100);
        var connected = new BlockingCollection<Guid>();
        server.ClientConnected += (s, e) => connected.Add(e.ClientId);
        Assert.True(server.StartServer());

        using var first = new TcpClient("127.0.0.1", port);
        Assert.True(connected.TryTake(out _, Wait));
        using var second = new TcpClient("127.0.0.1", port);
        second.ReceiveTimeout = 10000;

        // Read returning 0 means the server closed the second connection, and no ClientConnected
        // event was raised for it.
        Assert.Equal(0, second.GetStream().Read(new byte[1], 0, 1));
        Assert.Empty(connected);
    }

    [Fact]
    public void AClientTooSlowForItsQueueIsDropped()
    {
        var port = FreePort();
        var server = new ServerSocket(port, null, false, null, 10, 100, 100);
        var connected = new BlockingCollection<Guid>();
        var disconnected = new BlockingCollection<Guid>();
        server.ClientConnected += (s, e) => connected.Add(e.ClientId);
        server.ClientDisconnected += (s, e) => disconnected.Add(e.ClientId);
        Assert.True(server.StartServer());

        using var client = new TcpClient("127.0.0.1", port);
        Assert.True(connected.TryTake(out var clientId, Wait));
        // Eleven bytes are over the queue limit of 10, so the server drops the client.
        server.SendData(new ReadOnlyMemoryOwner<byte>(new byte[11]), clientId);

        Assert.True(disconnected.TryTake(out var goneId, Wait));
        Assert.Equal(clientId, goneId);
    }

    [Fact]
    public void APortInUseFailsToStart()
    {
        var listener = new TcpListener(IPAddress.Any, 0);
        listener.Start();
        var server = new ServerSocket(((IPEndPoint)listener.LocalEndpoint).Port, null, false, null, 1000000, 100, 100);

        // The listener on IPAddress.Any holds the port, so StartServer returns false instead of
        // throwing.
        Assert.False(server.StartServer());
        listener.Stop();
    }
}
