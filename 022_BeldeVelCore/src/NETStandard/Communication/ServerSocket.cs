using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using BeldeVel.Core.NETStandard.Logging;
using NLog;

namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// TCP server that many clients connect to. Each accepted client gets a Guid; what it sends is
/// raised as MessageReceived, and data sent to it waits in its own queue, written by its own
/// thread, so a slow client holds up no other. A client whose queue grows beyond the limit is
/// dropped. Optionally TLS with the given certificate, and heartbeats at a fixed interval.
/// </summary>
public class ServerSocket
{
    private const int RECEIVE_BUFFER_LENGTH = 8192;

    private static readonly ExtendedLogger logger = (ExtendedLogger)LogManager.GetCurrentClassLogger(typeof(ExtendedLogger));

    private readonly int myPort;
    private readonly HeartbeatConfiguration myHeartbeat;
    private readonly bool myUseSsl;
    private readonly X509Certificate myCertificate;
    private readonly int myMaxQueuedBytesPerClient;
    private readonly int myMaxClients;
    private readonly int myListenBacklog;
    private readonly ConcurrentDictionary<Guid, Client> myClients = new ConcurrentDictionary<Guid, Client>();
    private TcpListener myListener;
    private Timer myHeartbeatTimer;

    /// <param name="aPort">port listened on, on all addresses</param>
    /// <param name="aHeartbeat">heartbeats sent to every client; Nothing for none</param>
    /// <param name="aUseSsl">clients connect over TLS, authenticated with aCertificate</param>
    /// <param name="aMaxQueuedBytesPerClient">bytes that may wait unsent for one client before it is dropped</param>
    /// <param name="aMaxClients">clients served at once; further ones are closed on accept</param>
    /// <param name="aListenBacklog">connections the listener holds pending</param>
    public ServerSocket(int aPort, HeartbeatConfiguration aHeartbeat, bool aUseSsl, X509Certificate aCertificate, int aMaxQueuedBytesPerClient, int aMaxClients, int aListenBacklog)
    {
        myPort = aPort;
        myHeartbeat = aHeartbeat;
        myUseSsl = aUseSsl;
        myCertificate = aCertificate;
        myMaxQueuedBytesPerClient = aMaxQueuedBytesPerClient;
        myMaxClients = aMaxClients;
        myListenBacklog = aListenBacklog;
    }

    public event EventHandler<ClientConnectedEventArgs> ClientConnected;
    public event EventHandler<ClientDisconnectedEventArgs> ClientDisconnected;
    public event EventHandler<MessageReceivedEventArgs> MessageReceived;

    /// <summary>Starts listening; False when the port cannot be opened.</summary>
    public bool StartServer()
    {
        try
        {
            myListener = new TcpListener(IPAddress.Any, myPort);
            myListener.Start(myListenBacklog);
        }
        catch (Exception ex)
        {
            logger.Info(ex, "{8E3A1F52-0C7D-4B96-A2E5-71D4C9B0F318}", "Cannot listen on port {0}", myPort);
            myListener = null;
            return false;
        }

        new Thread(AcceptClients) { IsBackground = true, Name = "ServerSocket " + myPort }.Start();
        if (myHeartbeat != null && myHeartbeat.Interval > 0)
            myHeartbeatTimer = new Timer(SendHeartbeats, null, myHeartbeat.Interval, myHeartbeat.Interval);
        return true;
    }

    /// <summary>Queues the data for one client; an unknown client gets nothing.</summary>
    public void SendData(ReadOnlyMemoryOwner<byte> aData, Guid aClientId)
    {
        if (myClients.TryGetValue(aClientId, out var client)) Enqueue(client, aData.Memory);
    }

    /// <summary>Queues the same data for each of the clients.</summary>
    public void SendData(ReadOnlyMemoryOwner<byte> aData, IEnumerable<Guid> aClientIds)
    {
        foreach (var clientId in aClientIds) SendData(aData, clientId);
    }

    private void AcceptClients()
    {
        while (true)
        {
            TcpClient tcpClient;
            try
            {
                tcpClient = myListener.AcceptTcpClient();
            }
            catch (Exception ex)
            {
                logger.Info(ex, "{0B6D2E47-93A1-4C58-8F1E-5A7C3D2B9E60}", "Listener on port {0} ended", myPort);
                return;
            }

            if (myClients.Count >= myMaxClients)
            {
                tcpClient.Close();
                continue;
            }
            new Thread(() => ServeClient(tcpClient)) { IsBackground = true, Name = "ServerSocket client" }.Start();
        }
    }

    private void ServeClient(TcpClient aTcpClient)
    {
        Client client;
        try
        {
            Stream stream = aTcpClient.GetStream();
            if (myUseSsl)
            {
                var sslStream = new SslStream(stream, false);
                sslStream.AuthenticateAsServer(myCertificate);
                stream = sslStream;
            }
            client = new Client(Guid.NewGuid(), aTcpClient, stream);
        }
        catch (Exception ex)
        {
            logger.Info(ex, "{6F19C3A8-2B5E-4D07-9C41-E8A05B7D3F22}", "Client could not be set up");
            aTcpClient.Close();
            return;
        }

        myClients[client.Id] = client;
        ClientConnected?.Invoke(this, new ClientConnectedEventArgs(client.Id));
        new Thread(() => WriteQueue(client)) { IsBackground = true, Name = "ServerSocket send " + client.Id }.Start();

        try
        {
            var buffer = new byte[RECEIVE_BUFFER_LENGTH];
            int count;
            while ((count = client.Stream.Read(buffer, 0, buffer.Length)) > 0)
            {
                var message = new byte[count];
                Array.Copy(buffer, message, count);
                MessageReceived?.Invoke(this, new MessageReceivedEventArgs(client.Id, message));
            }
        }
        catch (Exception ex)
        {
            logger.Info(ex, "{D42B8E15-7A63-4F9C-B0D2-3E61C5A8F974}", "Reading from client {0} failed", client.Id);
        }
        Disconnect(client);
    }

    private void Enqueue(Client aClient, ReadOnlyMemory<byte> aData)
    {
        if (aData.IsEmpty) return;
        if (Interlocked.Add(ref aClient.QueuedBytes, aData.Length) > myMaxQueuedBytesPerClient)
        {
            logger.WarnExt("{A7C05E39-4D18-4B62-8E9F-0D3B6A12C5E8}", $"Client {aClient.Id} takes its data too slowly - dropping it");
            Disconnect(aClient);
            return;
        }
        try
        {
            aClient.Queue.Add(aData);
        }
        catch (InvalidOperationException)
        {
            // the client has just gone
        }
    }

    private void WriteQueue(Client aClient)
    {
        try
        {
            foreach (var data in aClient.Queue.GetConsumingEnumerable())
            {
                var bytes = data.ToArray();
                aClient.Stream.Write(bytes, 0, bytes.Length);
                aClient.Stream.Flush();
                Interlocked.Add(ref aClient.QueuedBytes, -bytes.Length);
            }
        }
        catch (Exception ex)
        {
            logger.Info(ex, "{3E8F6B21-C05A-4D93-A7B4-92D1E0F5C6A7}", "Writing to client {0} failed", aClient.Id);
            Disconnect(aClient);
        }
    }

    private void SendHeartbeats(object aState)
    {
        foreach (var client in myClients.Values)
        {
            try
            {
                Enqueue(client, myHeartbeat.GetHeartbeatMessage(client.Id));
            }
            catch (Exception ex)
            {
                logger.Info(ex, "{C9A4D0E6-18B7-4F25-9D3C-6B0E2F7A1D85}", "Heartbeat for client {0} failed", client.Id);
            }
        }
    }

    private void Disconnect(Client aClient)
    {
        if (!myClients.TryRemove(aClient.Id, out _)) return;
        aClient.Queue.CompleteAdding();
        try
        {
            aClient.Stream.Dispose();
            aClient.TcpClient.Close();
        }
        catch (Exception)
        {
            // already closed
        }
        ClientDisconnected?.Invoke(this, new ClientDisconnectedEventArgs(aClient.Id));
    }

    private class Client
    {
        public Client(Guid anId, TcpClient aTcpClient, Stream aStream)
        {
            Id = anId;
            TcpClient = aTcpClient;
            Stream = aStream;
        }

        public readonly Guid Id;
        public readonly TcpClient TcpClient;
        public readonly Stream Stream;
        public readonly BlockingCollection<ReadOnlyMemory<byte>> Queue = new BlockingCollection<ReadOnlyMemory<byte>>();
        public long QueuedBytes;
    }
}
