/*
 * Runs a session with the RIS server over an FmsgClientConnection. Connect opens the transport and
 * sends a LoginCommand, then blocks until the login reply moves ConnectionState to Streaming or a
 * failure state. After that, a background loop reads, decodes and publishes incoming messages.
 * Transport state events are translated into RisConnectionState and published through
 * StateChanged, and a reconnect triggers a fresh login. ConnectionState is written from caller
 * threads, the transport's event and the receive loop.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Google.Protobuf;
using VALRAVIA.Fmsg.Client;
using VALRAVIA.Fmsg.Client.ConnectionEvents;
using VALRAVIA.Fmsg.Logging;
using VALRAVIA.RIS.Protocol.v1;

namespace VALRAVIA.RIS.Networking
{
    public class RisConnection : IDisposable
    {
        private readonly ILogger _Logger;

        public RisConnection(ILogger logger) : this(new FmsgClientConnection(logger))
        {
            _Logger = logger ?? new NoOpLogger();
        }

        /// <summary>
        /// Guards the state checks in SendMsg, StartConnecting and Disconnect. The event and
        /// receive paths change ConnectionState without taking it.
        /// </summary>
        private readonly object _SyncState = new object();

        /// <summary>
        /// Used when the parsed address carries no port, that is, when NetworkAddressParser left
        /// Port at 0.
        /// </summary>
        private const int DefaultPort = 23232;

        private readonly FmsgClientConnection _FmsgClientConnection;
        /// <summary>
        /// Kept after Connect so that DoAuthenticate can log in again when the transport
        /// reconnects. They are cleared only when opening the transport fails.
        /// </summary>
        private string Username { get; set; } = string.Empty;
        private string Password { get; set; } = string.Empty;
        private ClientInformation Information { get; set; } = new ClientInformation();
        /// <summary>
        /// Conversation id of the latest LoginCommand. Only a CommandResponse that carries this id
        /// ends authentication.
        /// </summary>
        private string _AuthConversationId;

        internal RisConnection(FmsgClientConnection fmsgClientConnection)
        {
            _FmsgClientConnection = fmsgClientConnection;
            _FmsgClientConnection.ConnectionStateChanged += OnFmsgClientConnectionStateChanged;
        }

        public bool Connected { get { return _FmsgClientConnection.Connected; } }
        public bool Disconnected { get { return !Connected; } }

        /// <summary>
        /// Handlers run on thread-pool tasks, not on the thread that changed the state.
        /// </summary>
        public event EventHandler<RisConnectionStateChangedEventArgs> StateChanged;

        public RisConnectionState ConnectionState { get; private set; }

        public event EventHandler<IMessage> MessageReceived;

        public int LastMeasuredLatencyMs { get { return _FmsgClientConnection.LastMeasuredLatencyMs; } }

        /// <summary>
        /// Gives each message a fresh GUID conversation id, wraps it in a RisRequest and that in an
        /// FmsgMessage. The returned id lets callers match replies to this request.
        /// </summary>
        private string InternalSendMsg(IMessage message)
        {
            var conversationId = Guid.NewGuid().ToString();
            var risRequest = message.ToRisRequest(conversationId);
            var fmsgMsg = risRequest.ToFmsgMessage();
            // The send is not awaited, so the id comes back without waiting for the send.
            _FmsgClientConnection.SendMsgAsync(fmsgMsg);
            return conversationId;
        }

        /// <summary>
        /// Stores a new state and publishes it. A state equal to the current one is dropped, so
        /// repeated transport events raise no duplicate StateChanged.
        /// </summary>
        private void UpdateConnectionState(RisConnectionState state, string message)
        {
            if (state == ConnectionState)
                return;

            ConnectionState = state;

            var eventArgs = new RisConnectionStateChangedEventArgs(ConnectionState, message);
            var handler = StateChanged;
            if (handler == null)
                return;


            // Each subscriber gets its own Task.Run, so handlers run concurrently and in no set
            // order, and their exceptions do not reach this thread. ConnectionState may have moved
            // on by the time a handler runs.
            foreach (var eventHandler in handler.GetInvocationList())
            {
                Task.Run(() => ((EventHandler<RisConnectionStateChangedEventArgs>)eventHandler).Invoke(this, eventArgs));
            }

        }

        private void UpdateConnectionState(RisConnectionState state)
        {
            UpdateConnectionState(state, string.Empty);
        }

        /// <summary>
        /// Turns a transport error into the failure that fits the current phase. Connecting becomes
        /// ConnectionFailed, a later active phase becomes ConnectionLost, and Disconnecting
        /// completes as Disconnected. Other states ignore the error.
        /// </summary>
        private void HandleConnectionError(string message)
        {
            switch (ConnectionState)
            {
                case RisConnectionState.Connecting:
                    UpdateConnectionState(RisConnectionState.ConnectionFailed, message);
                    break;
                case RisConnectionState.Authenticating:
                case RisConnectionState.Streaming:
                case RisConnectionState.StoppedStreaming:
                case RisConnectionState.Reconnecting:
                    UpdateConnectionState(RisConnectionState.ConnectionLost, message);
                    break;
                case RisConnectionState.Disconnecting:
                    UpdateConnectionState(RisConnectionState.Disconnected, message);
                    break;

            }
        }

        /// <summary>
        /// Sets Authenticating before sending, so that the reply, on whichever thread reads it, is
        /// routed to TryHandleAuthenticationResponse. The conversation id is kept for matching that
        /// reply.
        /// </summary>
        private void DoAuthenticate()
        {
            UpdateConnectionState(RisConnectionState.Authenticating);

            var loginCmd = new LoginCommand { 
                Username = Username, 
                Password = Password,
                ClientName = Information.Name,
                ClientDescription = Information.Description
            };
            _AuthConversationId = InternalSendMsg(loginCmd);
        }

        /// <summary>
        /// Returns true when the message was consumed as the login outcome. False hands it on to
        /// MessageReceived.
        /// </summary>
        private bool TryHandleAuthenticationResponse(IMessage message)
        {
            if (message is CommandResponse cmdResp)
            {
                // A CommandResponse for another conversation is not the login reply. Any matching
                // CommandResponse counts as success, and its content is not inspected.
                if (cmdResp.ConversationId != _AuthConversationId)
                    return false;

                UpdateConnectionState(RisConnectionState.Streaming);
                return true;
            }

            // An ExceptionResponse from any conversation ends the login. During Connect,
            // Disconnect leaves the state Disconnected, and WaitUntilSuccessOrError reports that
            // as AuthenticationFailed.
            if (message is ExceptionResponse)
            {
                Disconnect();
                return true;
            }

            return false;
        }


        /// <summary>
        /// Maps transport states onto RisConnectionState. Connecting and TryingToListen both show
        /// as Connecting, NotResponding shows as StoppedStreaming, and errors go through
        /// HandleConnectionError.
        /// </summary>
        private void OnFmsgClientConnectionStateChanged(object sender, FmsgClientConnectionStateChangedEventArgs e)
        {
            switch (e.State)
            {
                case FmsgClientConnectionState.Connecting:
                    UpdateConnectionState(RisConnectionState.Connecting, e.Message);
                    break;
                case FmsgClientConnectionState.TryingToListen:
                    UpdateConnectionState(RisConnectionState.Connecting, e.Message);
                    break;
                case FmsgClientConnectionState.NotResponding:
                    UpdateConnectionState(RisConnectionState.StoppedStreaming, e.Message);
                    break;
                // Nothing happens here on the first connect, because Connect sends the login
                // itself. After a reconnect the session logs in again, and after a stall it
                // resumes Streaming.
                case FmsgClientConnectionState.Connected:
                    if (ConnectionState == RisConnectionState.Reconnecting)
                    {
                        DoAuthenticate();
                        break;
                    }
                    if (ConnectionState == RisConnectionState.StoppedStreaming)
                    {
                        UpdateConnectionState(RisConnectionState.Streaming, e.Message);
                        break;
                    }
                    break;
                case FmsgClientConnectionState.Reconnecting:
                    UpdateConnectionState(RisConnectionState.Reconnecting, e.Message);
                    break;
                case FmsgClientConnectionState.Disconnecting:
                    UpdateConnectionState(RisConnectionState.Disconnecting, e.Message);
                    break;
                case FmsgClientConnectionState.Disconnected:
                    UpdateConnectionState(RisConnectionState.Disconnected, e.Message);
                    break;
                case FmsgClientConnectionState.DisconnectedByEndPoint:
                    UpdateConnectionState(RisConnectionState.DisconnectedEndPoint, e.Message);
                    break;
                case FmsgClientConnectionState.Error:
                    HandleConnectionError(e.Message);
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        ~RisConnection()
        {
            Dispose(false);
        }

        /// <summary>
        /// Decodes an incoming message by finding the IMessage type in the protocol assembly whose
        /// namespace-dot-name equals PayloadType, then creating it and filling it from the payload.
        /// During authentication the login reply is consumed instead of published.
        /// </summary>
        private void HandleFmsgClientConnectionMessageReceived(FmsgClientConnectionReceivedMessageEventArgs e)
        {
            //Build probuf object
            var types = typeof(LoginCommand).Assembly.GetTypes();
            // Single throws when no type or more than one type matches. The background loop logs
            // that error, while in Connect's login loop it aborts Connect.
            var msgType = types
                .Where(x => x.GetInterfaces().Contains(typeof(IMessage)) && x != typeof(IMessage))
                .Single(x => x.Namespace + "." + x.Name == e.Message.PayloadType);

            var msg = (IMessage)Activator.CreateInstance(msgType);
            msg.MergeFrom(e.Message.Payload);

            if (ConnectionState == RisConnectionState.Authenticating)
            {
                if (!TryHandleAuthenticationResponse(msg))
                {
                    MessageReceived?.Invoke(this, msg);
                }
            }
            else
                MessageReceived?.Invoke(this, msg);
        }

        /// <summary>
        /// Allowed only in Streaming, so a stalled or reconnecting session rejects sends. Returns
        /// the conversation id of the sent request.
        /// </summary>
        public string SendMsg(IMessage message)
        {
            lock (_SyncState)
            {
                if (ConnectionState != RisConnectionState.Streaming)
                {
                    throw new NetworkingException("Failed to send because the connection is either not connected or authenticated.", ErrorCodes.NotConnectedOrAuthenticated);
                }

                return InternalSendMsg(message);
            }
        }

        /// <summary>
        /// Blocks until the session is Streaming or has failed. Every failure, including the
        /// timeout and authentication ones, is rewrapped as NotConnectedOrAuthenticated, so the
        /// specific code is found only on the InnerException.
        /// </summary>
        public void Connect(string networkAddress, string username, string password, EncryptionMethod encryptionMethod, ClientInformation information)
        {
            try
            {
                var network = new NetworkAddressParser(networkAddress);
                var address = network.Address;
                var port = network.Port == 0 ? DefaultPort : network.Port;

                StartConnecting(username, password, encryptionMethod, information, address, port);
                DoAuthenticate();
                // Messages are read on this thread until the login reply ends Authenticating,
                // before the background loop exists. Others before it go on to MessageReceived.
                while (ConnectionState == RisConnectionState.Authenticating)
                    HandleFmsgClientConnectionMessageReceived(new FmsgClientConnectionReceivedMessageEventArgs(_FmsgClientConnection.ReceiveMsg()));
                
                // Returns only in Streaming, since every other end state throws, so the receive
                // loop below starts only for a logged-in session.
                WaitUntilSuccessOrError();

                // The task is neither kept nor awaited. A message that fails to decode, or whose
                // handler throws, is logged and skipped.
                var listenForRespTask = Task.Run(() =>
                {
                    var running = true;
                    while (running)
                    {
                        try
                        {
                            var receivedMsg = _FmsgClientConnection.ReceiveMsg();
                            try
                            {
                                HandleFmsgClientConnectionMessageReceived(
                                    new FmsgClientConnectionReceivedMessageEventArgs(receivedMsg));
                            }
                            catch (Exception handleEx)
                            {
                                _Logger.Debug($"Failed to handle message: {handleEx.Message}");
                            }
                        }
                        catch (Exception ex)
                        {
                            _Logger.Debug($"Stopped connection: {ex.Message}");
                        
                            // A receive failure during NotResponding or Reconnecting keeps the
                            // loop alive, so messages after a reconnect are still read, including
                            // the new login reply.
                            var state = _FmsgClientConnection.ClientConnectionState;
                            if (state == FmsgClientConnectionState.NotResponding ||
                                state == FmsgClientConnectionState.Reconnecting)
                                continue;

                            running = false;
                        }
                    }
                });
            }
            catch (Exception ex)
            {
                throw new NetworkingException("Failed to connect to " + networkAddress,
                    ErrorCodes.NotConnectedOrAuthenticated, ex);
            }
        }

        /// <summary>
        /// The state check, storing the login data and opening the transport all happen under the
        /// lock, so two Connect calls cannot both pass the check.
        /// </summary>
        private void StartConnecting(string username, string password, EncryptionMethod encryptionMethod,
            ClientInformation information, string address, int port)
        {
            lock (_SyncState)
            {
                if (ConnectionState == RisConnectionState.Connecting ||
                    ConnectionState == RisConnectionState.Authenticating ||
                    ConnectionState == RisConnectionState.Streaming ||
                    ConnectionState == RisConnectionState.StoppedStreaming ||
                    ConnectionState == RisConnectionState.Reconnecting ||
                    ConnectionState == RisConnectionState.Disconnecting)
                {
                    throw new NetworkingException(
                        "Cannot connect because a connect or disconnect is already in progress.",
                        ErrorCodes.ConnectFailedAlreadyDisconnecting);
                }

                Username = username;
                Password = password;
                Information = information;

                try
                {
                    UpdateConnectionState(RisConnectionState.Connecting);
                    _FmsgClientConnection.Connect(address, port, encryptionMethod == EncryptionMethod.Ssl);
                }
                catch (Exception ex)
                {
                    UpdateConnectionState(RisConnectionState.ConnectionFailed,ex.Message);
                    Username = string.Empty;
                    Password = string.Empty;
                    throw new NetworkingException(ex.Message, ErrorCodes.ConnectFailedAlreadyDisconnecting, ex);
                }
            }
        }

        /// <summary>
        /// Polls every 20 ms until the state is Streaming or an end state, then turns each failure
        /// end state into its own exception.
        /// </summary>
        private void WaitUntilSuccessOrError()
        {
            var startTime = DateTime.Now;
            while (ConnectionState != RisConnectionState.Streaming
                   && ConnectionState != RisConnectionState.Disconnected
                   && ConnectionState != RisConnectionState.DisconnectedEndPoint
                   && ConnectionState != RisConnectionState.ConnectionLost
                   && ConnectionState != RisConnectionState.ConnectionFailed)
            {
                Thread.Sleep(20);
                // These are seconds: the TimeSpan below takes days, hours, minutes and seconds,
                // which gives 20 s normally and 500 s with a debugger attached.
                var checkTimeout = System.Diagnostics.Debugger.IsAttached ? 500 : 20;
                if (DateTime.Now - startTime >= new TimeSpan(0, 0, 0, checkTimeout))
                {
                    // The state becomes ConnectionFailed even if this disconnect throws. In that
                    // case the disconnect's exception propagates instead of the Timeout one.
                    try
                    {
                        _FmsgClientConnection.Disconnect();
                    }
                    finally
                    {
                        UpdateConnectionState(RisConnectionState.ConnectionFailed, "A timeout has occurred while trying to connect.");
                    }
                    throw new NetworkingException("A timeout has occurred while trying to connect.", ErrorCodes.Timeout);
                }
            }

            switch (ConnectionState)
            {
                case RisConnectionState.ConnectionFailed:
                    throw new NetworkingException(
                        "Failed to connect.",
                        ErrorCodes.ConnectFailed);
                case RisConnectionState.DisconnectedEndPoint:
                case RisConnectionState.ConnectionLost:
                    throw new NetworkingException(
                        "The connection was lost while connecting.",
                        ErrorCodes.ConnectFailed);
                // A plain Disconnected while connecting is read as a failed login, since the
                // ExceptionResponse path ends this way, and it is reported as
                // AuthenticationFailed.
                case RisConnectionState.Disconnected:
                    UpdateConnectionState(RisConnectionState.AuthenticationFailed, "Failed to authenticate.");
                    throw new NetworkingException(
                        "Failed to authenticate.",
                        ErrorCodes.AuthenticationFailed);
            }
        }

        /// <summary>
        /// Runs the blocking Connect on the thread pool, and its NetworkingException surfaces
        /// through the returned task.
        /// </summary>
        public Task ConnectAsync(string networkAddress, string username, string password,
            EncryptionMethod encryptionMethod, ClientInformation information)
        {
            return Task.Run(() =>
            {
                Connect(networkAddress, username, password, encryptionMethod, information);
            });
        }

        /// <summary>
        /// Requires the transport to be connected, not any particular ConnectionState. After asking
        /// the transport to disconnect, it blocks with no timeout until the state event reports
        /// Disconnected or DisconnectedEndPoint.
        /// </summary>
        public void Disconnect()
        {
            lock (_SyncState)
            {

                if (!_FmsgClientConnection.Connected)
                {
                    throw new NetworkingException("Cannot disconnect because the connection is not connected.",
                                                  ErrorCodes.FailedDisconnectNotConnected);
                }
                try
                {
                    UpdateConnectionState(RisConnectionState.Disconnecting);
                    _FmsgClientConnection.Disconnect();
                }
                catch (Exception ex)
                {
                    // If the transport's disconnect throws, the state is forced to Disconnected
                    // before FailedDisconnect is raised.
                    UpdateConnectionState(RisConnectionState.Disconnected);
                    throw new NetworkingException("Failed to disconnect", ErrorCodes.FailedDisconnect, ex);
                }
            }

            // Because this wait is outside the lock, SendMsg and Connect fail at once on their
            // state checks instead of blocking for the whole disconnect.
            while (ConnectionState != RisConnectionState.Disconnected && ConnectionState != RisConnectionState.DisconnectedEndPoint)
            {
                Thread.Sleep(20);
            }

        }

        public Task DisconnectAsync()
        {
            return Task.Run(Disconnect);
        }

        /// <summary>
        /// Both Dispose and the finalizer dispose the transport and suppress further finalization.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            _FmsgClientConnection?.Dispose();
            GC.SuppressFinalize(this);
        }

        public void Dispose()
        {
            Dispose(true);
        }
    }
}
