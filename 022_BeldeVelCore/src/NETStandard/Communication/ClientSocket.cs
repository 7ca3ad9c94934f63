using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using BeldeVel.Core.NETStandard.Logging;
using NLog;

namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// TCP client of a timing feed. ConnectToSocket starts a background thread that connects, reads
/// and, when the connection fails, drops, stays silent longer than the timeout or the server
/// reports an error, connects again after a short wait. What arrives is decoded with the given
/// encoding (null characters trimmed if asked) and handed on as UTF-8 bytes; without an encoding
/// the bytes are handed on as received.
/// </summary>
public class ClientSocket : IClientSocket
{
    private const int RECEIVE_BUFFER_LENGTH = 8192;

    /// <summary>Wait in ms between a failed or lost connection and the next attempt.</summary>
    private const int RECONNECT_DELAY = 3000;

    private static readonly ExtendedLogger logger = (ExtendedLogger)LogManager.GetCurrentClassLogger(typeof(ExtendedLogger));

    private readonly int myTimeout;
    private readonly bool myTrimNullCharacters;
    private readonly Encoding myEncoding;
    private readonly int myErrorRetryAttempts;

    private readonly object myLock = new object();
    private readonly object mySendLock = new object();
    private readonly ManualResetEvent myWakeUp = new ManualResetEvent(false);
    private Thread myThread;
    private TcpClient myClient;
    private Stream myStream;
    private bool myEnded;
    private bool myErrorPending;
    private string myErrorMessage = "";
    private int myErrorCount;
    private long myLastDataTimestamp;

    /// <param name="aTimeout">ms without data after which the connection counts as dead and is made again; 0 or less: no limit.</param>
    /// <param name="anErrorRetryAttempts">how many errors reported by the server are followed by a new connection; the next one ends the socket.</param>
    public ClientSocket(SocketConnectionInformation aConnectionInformation, int aTimeout, bool aTrimNullCharacters, Encoding anEncoding, int anErrorRetryAttempts)
    {
        ConnectionInformation = aConnectionInformation;
        myTimeout = aTimeout;
        myTrimNullCharacters = aTrimNullCharacters;
        myEncoding = anEncoding;
        myErrorRetryAttempts = anErrorRetryAttempts;
    }

    public event EventHandler<ReadOnlyMemory<byte>> HandleDataReceived;
    public event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged;
    public event EventHandler SocketConnectionCompleted;

    protected SocketConnectionInformation ConnectionInformation { get; }

    public string ID => ConnectionInformation.ToString();

    public eSocketConnectionStatus ConnectionStatus { get; private set; } = eSocketConnectionStatus.NotConnected;

    public void ConnectToSocket()
    {
        lock (myLock)
        {
            if (myThread != null) return;
            myEnded = false;
            myErrorPending = false;
            myErrorCount = 0;
            myThread = new Thread(RunConnection) { IsBackground = true, Name = "ClientSocket " + ID };
            myThread.Start();
        }
    }

    public void EndConnection()
    {
        lock (myLock)
        {
            myEnded = true;
            myWakeUp.Set();
            CloseConnection();
        }
        SetStatus(eSocketConnectionStatus.Closed, "");
    }

    public void HandleErrorFromServer(string aMessage)
    {
        lock (myLock)
        {
            if (myEnded || myThread == null) return;
            myErrorCount++;
            myErrorPending = true;
            myErrorMessage = aMessage ?? "";
            CloseConnection();
        }
    }

    public int SendData(byte[] aData)
    {
        Stream stream;
        lock (myLock) stream = myStream;
        if (stream == null) throw new InvalidOperationException(ID + " is not connected");
        lock (mySendLock)
        {
            stream.Write(aData, 0, aData.Length);
            stream.Flush();
        }
        return aData.Length;
    }

    /// <summary>The stream the connection reads and writes; the plain network stream here.</summary>
    protected virtual Stream OpenStream(TcpClient aClient) => aClient.GetStream();

    /// <summary>
    /// What is handed on for the bytes just read: decoded with the socket's encoding (a character
    /// split between two reads waits in the decoder), nulls trimmed if asked, as UTF-8; without an
    /// encoding (no decoder) the bytes as received.
    /// </summary>
    protected virtual ReadOnlyMemory<byte> ConvertReceivedData(Decoder aDecoder, byte[] aBuffer, int aCount)
    {
        if (aDecoder == null) return aBuffer.AsSpan(0, aCount).ToArray();
        var chars = new char[aDecoder.GetCharCount(aBuffer, 0, aCount)];
        int charCount = aDecoder.GetChars(aBuffer, 0, aCount, chars, 0);
        string text = new string(chars, 0, charCount);
        if (myTrimNullCharacters) text = text.Trim('\0');
        return Encoding.UTF8.GetBytes(text);
    }

    private void RunConnection()
    {
        while (true)
        {
            bool connected = false;
            try
            {
                var client = new TcpClient();
                lock (myLock)
                {
                    if (myEnded) break;
                    myWakeUp.Reset();
                    myClient = client;
                }
                SetStatus(eSocketConnectionStatus.Connecting, "");
                Connect(client);
                var stream = OpenStream(client);
                lock (myLock)
                {
                    if (myEnded) break;
                    myStream = stream;
                }
                connected = true;
                myLastDataTimestamp = Stopwatch.GetTimestamp();
                SetStatus(eSocketConnectionStatus.Connected, "");
                SocketConnectionCompleted?.Invoke(this, EventArgs.Empty);
                ReadUntilClosed(stream);
                if (!IsEnded && !IsErrorPending) SetStatus(eSocketConnectionStatus.Closed, "connection closed by the server");
            }
            catch (Exception ex)
            {
                if (!IsEnded && !IsErrorPending)
                {
                    logger.Info(ex, "{5C0B7E2A-61D4-4F3B-9A87-2E4D1F6C8B03}", "Connection {0} failed", ID);
                    if (connected && myTimeout > 0 && ElapsedSinceLastData >= myTimeout)
                        SetStatus(eSocketConnectionStatus.TimedOut, $"no data for {myTimeout} ms");
                    else
                        SetStatus(connected ? eSocketConnectionStatus.ConnectionError : eSocketConnectionStatus.ConnectionFailed, ex.Message);
                }
            }

            string errorMessage;
            bool exhausted;
            lock (myLock)
            {
                CloseConnection();
                if (myEnded) break;
                errorMessage = myErrorMessage;
                exhausted = myErrorPending && myErrorCount > myErrorRetryAttempts;
                if (exhausted) myThread = null;
            }
            if (exhausted)
            {
                SetStatus(eSocketConnectionStatus.ReconnectionAttemptsExhausted, errorMessage);
                return;
            }
            if (IsErrorPending) SetStatus(eSocketConnectionStatus.WaitingForErrorRecovery, errorMessage);
            myWakeUp.WaitOne(RECONNECT_DELAY);
            lock (myLock) myErrorPending = false;
        }
        lock (myLock) myThread = null;
    }

    private bool IsEnded
    {
        get { lock (myLock) return myEnded; }
    }

    private bool IsErrorPending
    {
        get { lock (myLock) return myErrorPending; }
    }

    private double ElapsedSinceLastData => (Stopwatch.GetTimestamp() - myLastDataTimestamp) * 1000.0 / Stopwatch.Frequency;

    private void Connect(TcpClient aClient)
    {
        if (myTimeout > 0)
        {
            aClient.ReceiveTimeout = myTimeout;
            var connecting = aClient.ConnectAsync(ConnectionInformation.Host, ConnectionInformation.Port);
            if (!connecting.Wait(myTimeout)) throw new TimeoutException($"no connection to {ID} within {myTimeout} ms");
        }
        else
        {
            aClient.Connect(ConnectionInformation.Host, ConnectionInformation.Port);
        }
    }

    private void ReadUntilClosed(Stream aStream)
    {
        var decoder = myEncoding?.GetDecoder();
        var buffer = new byte[RECEIVE_BUFFER_LENGTH];
        int count;
        while ((count = aStream.Read(buffer, 0, buffer.Length)) > 0)
        {
            myLastDataTimestamp = Stopwatch.GetTimestamp();
            var data = ConvertReceivedData(decoder, buffer, count);
            if (data.Length > 0) HandleDataReceived?.Invoke(this, data);
        }
    }

    private void CloseConnection()
    {
        try
        {
            myStream?.Dispose();
            myClient?.Close();
        }
        catch (Exception)
        {
            // already closed
        }
        myStream = null;
        myClient = null;
    }

    private void SetStatus(eSocketConnectionStatus aStatus, string aMessage)
    {
        if (ConnectionStatus == aStatus) return;
        ConnectionStatus = aStatus;
        ConnectionStatusChanged?.Invoke(this, new ConnectionStatusChangedEventArgs(ConnectionInformation.Host, aStatus, aMessage));
    }
}
