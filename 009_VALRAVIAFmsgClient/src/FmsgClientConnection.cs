/*
 * Wraps a single IFmsgStream in a client API whose Connect, Disconnect, SendMsg and ReceiveMsg
 * calls block until done. Every event the class handles is serialized through one background
 * thread. That thread takes IFmsgClientConnectionEvent items from _EventQueue and dispatches each
 * by its exact runtime type. Stream callbacks, the probe timer and the public methods only enqueue
 * events. A public call checks state under _SyncState, subscribes a temporary handler to the
 * internal events, enqueues work, then blocks on a ManualResetEvent or a cancellation token. It
 * wakes when the event thread reports a matching state change or sent message. Once connected, a
 * repeating 5000 ms timer sends heartbeats, measures latency, and escalates to NotResponding and
 * then Reconnecting when replies stop.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using VALRAVIA.Fmsg.Client.ConnectionEvents;
using VALRAVIA.Fmsg.Client.InternalEvents;
using VALRAVIA.Fmsg.Logging;
using VALRAVIA.Fmsg.Networking;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Client
{
    /// <summary>
    /// A connection handler for sending and receiving 
    /// </summary>
    public class FmsgClientConnection : IDisposable
    {
        #region private constants

        /// <summary>
        /// The check in OnProbingConnectionEvent is a strict greater-than, made after
        /// RequestHeartBeat has already incremented the counter. With no replies the counter reads
        /// 1, 2 and then 3 on the third probe, so NotResponding is reached about 15 s after the
        /// last reply.
        /// </summary>
        private const int UnrespondedHeartbeatsBeforeUnresponsive = 2;
        /// <summary>
        /// Equals 4, so the fifth unanswered probe (counter 5) switches to Reconnecting, roughly 25
        /// s after the last reply at the 5000 ms probe period.
        /// </summary>
        private const int UnrespondedHeartbeatsBeforeReconnect = UnrespondedHeartbeatsBeforeUnresponsive + 2;

        #endregion
        
        #region private fields

        /// <summary>
        /// Set when Connect accepts a request and cleared when Connect returns, or earlier by
        /// UpdateState on a terminal state. While set, a second Connect is rejected and stream
        /// errors in state Connecting schedule another connect attempt.
        /// </summary>
        private bool _RequestedNewConnection;
        /// <summary>
        /// Guards against a second Disconnect while one is still waiting for its result.
        /// </summary>
        private bool _RequestedDisconnect;
        /// <summary>
        /// Set once under the lock by StopEventProcessorThread and never cleared, so after disposal
        /// every Connect, Disconnect, SendMsg and ReceiveMsg call throws.
        /// </summary>
        private bool _StoppingEventLoop;
        
        /// <summary>
        /// Factory that also serves to ease unit testing 
        /// </summary>
        private readonly Func<ILogger, IFmsgStream> _FmsgStreamFactory;
        
        /// <summary> Stream used for sending and receiving Fmsg messages </summary>
        private IFmsgStream _FmsgStream;

        /// <summary> Used for probing the connection state every so often</summary>
        private System.Timers.Timer _ProbeConnectionTimer;
        /// <summary> Counts how many times the probing mechanism tried to probe (should be reset at regular intervals) </summary>
        private uint _HeartBeatCounter;

        /// <summary>
        /// Reset by Connect before it enqueues its request. Set by Connect's state handler on a
        /// terminal state, or by SignalAll.
        /// </summary>
        private readonly ManualResetEvent _ConnectingDone = new ManualResetEvent(false);
        /// <summary>
        /// Same role as _ConnectingDone, but for Disconnect.
        /// </summary>
        private readonly ManualResetEvent _DisconnectingDone = new ManualResetEvent(false);

        /// <summary>
        /// Lookup uses the exact runtime type, so an event of a derived type finds no handler and
        /// is dropped with a warning. Filled only in the constructor before the event thread
        /// starts, and read only on that thread afterwards.
        /// </summary>
        private readonly Dictionary<Type, Action<IFmsgClientConnectionEvent>> _EventHandlerDispatchTable = new Dictionary<Type, Action<IFmsgClientConnectionEvent>>();
        /// <summary>
        /// Has a single consumer, the event-processing thread, so handlers run one at a time in the
        /// order their events were added.
        /// </summary>
        private readonly BlockingCollection<IFmsgClientConnectionEvent> _EventQueue = new BlockingCollection<IFmsgClientConnectionEvent>();
        /// <summary>
        /// Holds received messages other than heartbeats until ReceiveMsg takes them. Nothing in
        /// this class clears it, so messages buffered before a reconnect stay available to later
        /// ReceiveMsg calls.
        /// </summary>
        private readonly BlockingCollection<FmsgMessage> _ReceivedMessages = new BlockingCollection<FmsgMessage>();
        
        /// <summary>
        /// Used as a set of the token sources of pending ReceiveMsg calls, with key and value the
        /// same object, so SignalAll can cancel each one.
        /// </summary>
        private readonly ConcurrentDictionary<CancellationTokenSource, CancellationTokenSource> _ReceiveWaitingMap = new ConcurrentDictionary<CancellationTokenSource, CancellationTokenSource>();
        /// <summary>
        /// Maps each message a SendMsg call is waiting on to the event that releases that call. The
        /// key also stops the same message from being queued twice at once.
        /// </summary>
        private readonly ConcurrentDictionary<FmsgMessage, ManualResetEvent> _SendWaitingMap = new ConcurrentDictionary<FmsgMessage, ManualResetEvent>();

        /// <summary>
        /// Cancelling this ends the blocking Take in ProcessEventQueue and then the loop itself. It
        /// is cancelled by a StopThreadRequestEvent or directly by a forced stop.
        /// </summary>
        private readonly CancellationTokenSource _ProcessEventQueueCancellationTokenSource = new CancellationTokenSource();
        private readonly Thread _ProcessEventQueueThread;
        
        /// <summary>
        /// Times the most recent heartbeat round trip. _LatencyStopwatchStartedAtTick tags that
        /// heartbeat so only its reply stops the stopwatch.
        /// </summary>
        private readonly Stopwatch _LatencyStopwatch = new Stopwatch();
        private int _LatencyStopwatchStartedAtTick;
        
        /// <summary> Logger for debug information </summary>
        private ILogger _Logger;

        /// <summary> Object to protect this class from race conditions</summary>
        private readonly object _SyncState = new object();
        
        /// <summary>  The period of time in ms between probe events </summary>
        private readonly double _ProbeConnectionTimerPeriod = 5000;

        /// <summary>
        /// These internal events are raised before the public ones. The blocking public methods
        /// subscribe to them for the length of one call and unsubscribe afterwards.
        /// </summary>
        private event EventHandler<FmsgClientConnectionStateChangedEventArgs> InternalConnectionStateChanged;
        private event EventHandler<FmsgClientConnectionSentMessageEventArgs> InternalMessageSent;

        #endregion

        #region construction

        /// <summary>
        /// Uses a factory that creates a real FmsgStream on each connect attempt.
        /// </summary>
        public FmsgClientConnection(ILogger logger = null)
            : this(x => new FmsgStream(x), logger)
        {
            // Pass a function that will create a IFmsgStream to the internal constructor. 
        }

        /// <summary>
        /// The factory runs on every StartConnect, so each reconnect works on a fresh stream
        /// instance rather than reopening the old one.
        /// </summary>
        internal FmsgClientConnection(Func<ILogger, IFmsgStream> fmsgStreamFactory, ILogger logger = null)
        {
            _FmsgStreamFactory = fmsgStreamFactory;
            
            _Logger = logger ?? new NoOpLogger();
            
            // Every handler must be registered before the thread starts, because the dispatch
            // table is not locked when the event thread reads it.
            _EventHandlerDispatchTable.Add(typeof(ThreadStartedEvent), x => OnThreadStartedEvent((ThreadStartedEvent)x));
            _EventHandlerDispatchTable.Add(typeof(StopThreadRequestEvent), x => OnStopThreadRequestedEvent((StopThreadRequestEvent)x));
            _EventHandlerDispatchTable.Add(typeof(ConnectEvent), x => OnConnectEvent((ConnectEvent)x));
            _EventHandlerDispatchTable.Add(typeof(DisconnectEvent), x => OnDisconnectEvent((DisconnectEvent)x));
            _EventHandlerDispatchTable.Add(typeof(ConnectionStateChangedEvent), x => OnConnectionStateChangedEvent((ConnectionStateChangedEvent)x));
            _EventHandlerDispatchTable.Add(typeof(SendMessageEvent), x => OnSendMessageEvent((SendMessageEvent)x));
            _EventHandlerDispatchTable.Add(typeof(MessageSentEvent), x => OnMessageSentEvent((MessageSentEvent)x));
            _EventHandlerDispatchTable.Add(typeof(MessageReceivedEvent), x => OnMessageReceivedEvent((MessageReceivedEvent)x));
            _EventHandlerDispatchTable.Add(typeof(ProbeConnectionEvent), x => OnProbingConnectionEvent((ProbeConnectionEvent)x));

            // A thread created this way is a foreground thread, so the process cannot end until
            // Dispose stops the event loop.
            _ProcessEventQueueThread = new Thread(this.ProcessEventQueue);
            // Starts the thread and queues the first event, which is handled by the empty
            // OnThreadStartedEvent.
            StartEventProcessorThread();
        }

        #endregion
        
        #region public properties and functions

        /// <summary> Event that trigger for this class for each state change</summary>
        public event EventHandler<FmsgClientConnectionStateChangedEventArgs> ConnectionStateChanged;
        /// <summary> Event that triggers for each successfully sent message </summary>
        public event EventHandler<FmsgClientConnectionSentMessageEventArgs> MessageSent;

        /// <summary> Indicates whether the connection is in the state Connected </summary>
        public bool Connected => ClientConnectionState == FmsgClientConnectionState.Connected;
        /// <summary> Indicates whether the connection is NOT in the state Connected </summary>
        public bool Disconnected => !Connected;
        /// <summary> Reports the address to which this class tries to connect to </summary>
        public string NetworkAddr { get; private set; }
        /// <summary> Reports the port to which this class tries to connect to </summary>
        public int Port { get; private set; }
        /// <summary> Reports which channel the client will use to connect to, false if the connection is NOT encrypted</summary>
        public bool SecureConnection { get; private set; }
        /// <summary> Latest measured latency to the connection </summary>
        public int LastMeasuredLatencyMs { get; private set; }
        /// <summary> the current state of the connection</summary>
        public FmsgClientConnectionState ClientConnectionState { get; private set; }

        /// <summary> To assign a specific logger which connection messages must be sent to </summary>
        /// <param name="logger">The logger where the messages will become logged </param>
        public FmsgClientConnection Using(ILogger logger)
        {
            // Unlike the constructor, this stores the argument as given without substituting a
            // NoOpLogger.
            this._Logger = logger;
            return this;
        }

        #endregion

        #region private functions

        /// <summary>
        /// Releases every caller blocked in a public method: both done events are set, every
        /// pending send event is set, and every pending receive token is cancelled. Runs when the
        /// event loop exits, so waiting callers return or throw instead of hanging. A waiting
        /// ReceiveMsg then reports "object disposed", because no state change gave it a reason.
        /// </summary>
        private void SignalAll()
        {
            _ConnectingDone.Set();
            _DisconnectingDone.Set();
            foreach (var sendWaitingMapItem in this._SendWaitingMap)
            {
                sendWaitingMapItem.Value.Set();
            }
            foreach (var receiveWaitingMapItem in this._ReceiveWaitingMap)
            {
                receiveWaitingMapItem.Value.Cancel();
            }
        }

        /// <summary>
        /// Subscribes the three stream callbacks, each of which only queues an event for the event
        /// thread.
        /// </summary>
        private void AttachAllFmsgStreamEventHandlersAt(IFmsgStream fmsgStream)
        {
            fmsgStream.StateChanged += this.OnFmsgStreamStateChangedEvent;
            fmsgStream.MessageReceived += this.OnFmsgStreamMessageReceivedEvent;
            fmsgStream.MessageSent += this.OnFmsgStreamMessageSentEvent;
        }

        /// <summary>
        /// Called before a stream is dropped so that late callbacks from it no longer add events to
        /// the queue.
        /// </summary>
        private void DetachAllFmsgStreamEventHandlersAt(IFmsgStream fmsgStream)
        {
            fmsgStream.StateChanged -= this.OnFmsgStreamStateChangedEvent;
            fmsgStream.MessageReceived -= this.OnFmsgStreamMessageReceivedEvent;
            fmsgStream.MessageSent -= this.OnFmsgStreamMessageSentEvent;
        }

        /// <summary>
        /// Body of the event thread. A handler exception is logged and turned into state Error
        /// without ending the loop. The loop ends only once the cancellation token is set.
        /// </summary>
        private void ProcessEventQueue()
        {
            while (!_ProcessEventQueueCancellationTokenSource.IsCancellationRequested)
            {
                try
                {
                    // Blocks until an event arrives or the token is cancelled; cancellation raises
                    // OperationCanceledException.
                    IFmsgClientConnectionEvent nextEvent = _EventQueue.Take(_ProcessEventQueueCancellationTokenSource.Token);
                    if (_EventHandlerDispatchTable.TryGetValue(nextEvent.GetType(), out var handler))
                    {
                        handler(nextEvent);
                    }
                    else
                    {
                        _Logger.Warn($"Dropping event '{nextEvent.GetType()}', because we do not know how to handle it.");
                    }
                }
                catch (OperationCanceledException)
                {
                    _Logger.Warn("ProcessEventQueue operation forced to stop.");
                }
                catch (Exception ex)
                {
                    _Logger.Error($"Error in FmsgClientConnection: {ex}.");
                    // Going through UpdateState raises InternalConnectionStateChanged, which wakes
                    // any Connect, Disconnect, SendMsg or ReceiveMsg call waiting on this
                    // connection.
                    UpdateState(FmsgClientConnectionState.Error, ex.Message);
                }
            }

            // Reached only after cancellation, so every still-blocked caller is released once no
            // more events will be handled.
            this.SignalAll();
        }
        
        private void StartEventProcessorThread()
        {
            _ProcessEventQueueThread.Start();
            _EventQueue.Add(new ThreadStartedEvent());
        }
        
        /// <summary>
        /// In graceful mode the stop request is queued behind pending events, so those are handled
        /// first. With force set, the token is cancelled at once and queued events are left
        /// unhandled. Join blocks the caller until the event thread has finished and run SignalAll.
        /// </summary>
        private void StopEventProcessorThread(bool force = false)
        {
            lock (_SyncState)
            {
                // Set before the stop is requested, so public calls arriving during shutdown are
                // rejected instead of queuing events that would never be handled.
                _StoppingEventLoop = true;
            }
            
            if (force)
            {
                _ProcessEventQueueCancellationTokenSource.Cancel();
            }
            else
            {
                _EventQueue.Add(new StopThreadRequestEvent());
            }

            _ProcessEventQueueThread.Join();
        }

        /// <summary>
        /// Runs on the event thread, either from a ConnectEvent or from a probe retry. Any previous
        /// stream is detached and disposed first. The address, port and encryption flag are stored
        /// on the properties so later retries reuse them. The stream reports its progress through
        /// StateChanged callbacks. A synchronous failure is reported as state Error, which makes a
        /// waiting Connect throw.
        /// </summary>
        private void StartConnect(string networkAddr, int port, bool encrypted = false)
        {
            try
            {
                if (_FmsgStream != null) // We're reconnecting so clean up the currently open connection
                {
                    DetachAllFmsgStreamEventHandlersAt(_FmsgStream);
                    _FmsgStream.Dispose();
                }

                NetworkAddr = networkAddr;
                Port = port;
                SecureConnection = encrypted;

                _FmsgStream = _FmsgStreamFactory(_Logger);
                AttachAllFmsgStreamEventHandlersAt(_FmsgStream);

                // From here async
                _FmsgStream.Connect(NetworkAddr, Port, SecureConnection);
            }
            catch (Exception ex)
            {
                if (_FmsgStream != null)
                {
                    DetachAllFmsgStreamEventHandlersAt(_FmsgStream);
                }
                UpdateState(FmsgClientConnectionState.Error, ex.Message);
            }
        }

        #endregion
        
        #region public functions

        /// <summary>
        /// Blocks until the connection reaches Connected, Error, Disconnected or
        /// DisconnectedByEndPoint, and throws only for Error. A stream error while in state
        /// Connecting does not end the wait. HandleErrorState schedules a retry 5000 ms later, so
        /// Connect keeps waiting through repeated attempts until one of those states is reached.
        /// </summary>
        public void Connect(string networkAddr, int port, bool encrypted = false)
        {
            string errorMsg = "";

            // Invoked on the event thread from UpdateState. It appends any message text to
            // errorMsg, for use in the exception text if the final state is Error.
            EventHandler<FmsgClientConnectionStateChangedEventArgs> stateChangedHandler = (_, args) =>
            {
                switch (args.State)
                {
                    case FmsgClientConnectionState.Connected:
                    case FmsgClientConnectionState.Error:
                    case FmsgClientConnectionState.Disconnected:
                    case FmsgClientConnectionState.DisconnectedByEndPoint:

                        if (args.Message.Length > 0)
                        {
                            errorMsg += ", " + args.Message;
                        }

                        _ConnectingDone.Set();
                        break;
                }
            };
            
            lock (_SyncState)
            {
                // Ready states are Idle (before any UpdateState), Disconnected, DisconnectedEndPoint
                // and Error.
                if (_StoppingEventLoop || _RequestedNewConnection ||
                    (this.ClientConnectionState != FmsgClientConnectionState.Idle && this.ClientConnectionState != FmsgClientConnectionState.Disconnected &&
                     this.ClientConnectionState != FmsgClientConnectionState.DisconnectedByEndPoint &&
                     this.ClientConnectionState != FmsgClientConnectionState.Error))
                {
                    throw new InvalidOperationException("Cannot connect, because state is not ready to connect");
                }

                // The flag, the handler subscription and the enqueue all happen inside the same
                // lock as the state check, so two concurrent callers cannot both pass the check.
                _RequestedNewConnection = true;
                _ConnectingDone.Reset();
                InternalConnectionStateChanged += stateChangedHandler;

                _EventQueue.Add(new ConnectEvent(networkAddr, port, encrypted));
            }

            // Waits outside the lock, because the event thread must take _SyncState in UpdateState
            // before it can signal this event.
            _ConnectingDone.WaitOne();
            lock (_SyncState)
            {
                InternalConnectionStateChanged -= stateChangedHandler;
                _RequestedNewConnection = false;
                // For example, a connect that ends in DisconnectedByEndPoint returns normally,
                // while one that ends in Error throws with the collected messages appended.
                if (this.ClientConnectionState == FmsgClientConnectionState.Error)
                {
                    throw new InvalidOperationException($"Failed to connect with {networkAddr} at port {port}{errorMsg}");
                }
            }
        }

        public Task ConnectAsync(string networkAddr, int port, bool encrypted = false)
        {
            // Runs the blocking call on a thread-pool thread, and any exception it throws is
            // surfaced through the returned Task.
            return Task.Run(()  => Connect(networkAddr, port, encrypted));
        }
        
        /// <summary>
        /// Accepted only when the state is not one of those listed in the check below, for example
        /// Connecting, Authenticating, Connected, NotResponding or Reconnecting. It blocks until
        /// the stream reports Disconnected, DisconnectedByEndPoint or Error, and throws only for
        /// Error.
        /// </summary>
        public void Disconnect()
        {
            string errorMsg = "";

            EventHandler<FmsgClientConnectionStateChangedEventArgs> stateChangedHandler = (_, args) =>
            {
                switch (args.State)
                {
                    case FmsgClientConnectionState.Error:
                    case FmsgClientConnectionState.DisconnectedByEndPoint:
                    case FmsgClientConnectionState.Disconnected:

                        if (args.Message.Length > 0)
                        {
                            errorMsg += ", " + args.Message;
                        }

                        _DisconnectingDone.Set();

                        break;
                }
               
                if (args.State == FmsgClientConnectionState.Disconnected ||
                    args.State == FmsgClientConnectionState.DisconnectedByEndPoint ||
                    args.State == FmsgClientConnectionState.Error)
                {
                    _DisconnectingDone.Set();
                }
            };
            
            lock (_SyncState)
            {
                // Rejected while stopping, while another Disconnect is pending, and in state Idle
                // (the value before any UpdateState), Disconnecting, Disconnected,
                // DisconnectedEndPoint or Error.
                if (this._StoppingEventLoop || _RequestedDisconnect || (this.ClientConnectionState == FmsgClientConnectionState.Idle ||
                                           this.ClientConnectionState == FmsgClientConnectionState.Disconnecting ||
                                           this.ClientConnectionState == FmsgClientConnectionState.Disconnected ||
                                           this.ClientConnectionState == FmsgClientConnectionState.DisconnectedByEndPoint ||
                                           this.ClientConnectionState == FmsgClientConnectionState.Error))
                {
                    throw new InvalidOperationException("Failed to disconnect, because state is not connected or busy connecting");
                }

                _RequestedDisconnect = true;
                _DisconnectingDone.Reset();
                InternalConnectionStateChanged += stateChangedHandler;

                // Handled on the event thread by calling Disconnect on the current stream; the
                // result comes back as stream state events.
                _EventQueue.Add(new DisconnectEvent());
            }
            
            _DisconnectingDone.WaitOne();
            lock (_SyncState)
            {
                InternalConnectionStateChanged -= stateChangedHandler;
                _RequestedDisconnect = false;
                if (this.ClientConnectionState == FmsgClientConnectionState.Error)
                {
                    throw new InvalidOperationException("Failed to disconnect" + errorMsg);
                }
            }
        }

        public Task DisconnectAsync()
        {
            return Task.Run(this.Disconnect);
        }

        /// <summary>
        /// Blocks until the stream reports that this exact instance was sent, checked by reference,
        /// or until the connection turns Disconnected, DisconnectedByEndPoint or Error, or
        /// SignalAll runs. Waking because of a state change also returns without an exception.
        /// </summary>
        public void SendMsg(FmsgMessage msg)
        {
            ManualResetEvent sendDone = new ManualResetEvent(false);

            EventHandler<FmsgClientConnectionSentMessageEventArgs> messageSentHandler = (sender, args) =>
            {
                if (ReferenceEquals(msg, args.Message))
                {
                    sendDone.Set();
                }
            };

            EventHandler<FmsgClientConnectionStateChangedEventArgs> stateChangedHandler = (sender, args) =>
            {
                if (args.State == FmsgClientConnectionState.Disconnected ||
                    args.State == FmsgClientConnectionState.DisconnectedByEndPoint ||
                    args.State == FmsgClientConnectionState.Error)
                {
                    sendDone.Set();
                }
            };
            
            lock (_SyncState)
            {
                if (_StoppingEventLoop || this.Disconnected)
                {
                    throw new InvalidOperationException("Failed to send message, because state is not ready to send");
                }

                // The update delegate runs only when the message is already a key, so queuing the
                // same message while it is still pending throws. This happens inside the lock,
                // before any handler is subscribed.
                _SendWaitingMap.AddOrUpdate(msg, sendDone, (_, __) =>
                {
                    throw new InvalidOperationException("Failed to send message, because this message is already queued");
                });
                InternalConnectionStateChanged += stateChangedHandler;
                InternalMessageSent += messageSentHandler;

                // The event thread hands the message to the stream with TrySend. The wait ends
                // when the stream's MessageSent callback comes back through OnMessageSentEvent.
                _EventQueue.Add(new SendMessageEvent(msg));
            }

            sendDone.WaitOne();

            // Remove it from the send waiting map
            if (!this._SendWaitingMap.TryRemove(msg, out sendDone))
            {
                throw new InvalidOperationException("Failed to remove sent message");
            }

            InternalConnectionStateChanged -= stateChangedHandler;
            InternalMessageSent -= messageSentHandler;
        }

        public Task SendMsgAsync(FmsgMessage msg)
        {
            return Task.Run(() => SendMsg(msg));
        }

        /// <summary>
        /// Returns a buffered message at once if one is queued; otherwise it blocks until a message
        /// arrives. The wait is cancelled when the connection turns Disconnected,
        /// DisconnectedByEndPoint or Error, with the error text or state name as the reason. A
        /// cancellation from SignalAll carries no reason and is reported as "object disposed".
        /// </summary>
        public FmsgMessage ReceiveMsg()
        {
            CancellationTokenSource cancelWait = new CancellationTokenSource();

            string cancelReason = "";

            EventHandler<FmsgClientConnectionStateChangedEventArgs> stateChangedHandler = (_, args) =>
            {
                if (args.State != FmsgClientConnectionState.Disconnected &&
                    args.State != FmsgClientConnectionState.DisconnectedByEndPoint && 
                    args.State != FmsgClientConnectionState.Error)
                {
                    return;
                }
                // For example, an endpoint close leads to "Failed to receive message,
                // DisconnectedByEndPoint", while an error uses the error's own message text.
                cancelReason = args.State == FmsgClientConnectionState.Error ? args.Message : args.State.ToString();
                cancelWait.Cancel();
            };
            
            lock (_SyncState)
            {
                if (_StoppingEventLoop || this.Disconnected)
                {
                    throw new InvalidOperationException($"Failed to receive message, because state is not ready to receive. Current state is {this.ClientConnectionState}");
                }

                // Registers this call's token source so that SignalAll can cancel it during
                // shutdown.
                if(!this._ReceiveWaitingMap.TryAdd(cancelWait, cancelWait))
                {
                    throw new InvalidOperationException("Failed to add notify token");
                }

                InternalConnectionStateChanged += stateChangedHandler;
            }

            try
            {
                FmsgMessage received = this._ReceivedMessages.Take(cancelWait.Token);

                lock(_SyncState)
                {
                    InternalConnectionStateChanged -= stateChangedHandler;
                }

                return received;
            }
            catch (OperationCanceledException)
            {
                if (cancelReason.Length == 0)
                {
                    cancelReason = "object disposed";
                }
                throw new InvalidOperationException("Failed to receive message, " + cancelReason);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to receive message, " + ex.Message);
            }
            finally
            {
                // Runs on every path, including after an exception, so the token source never
                // stays registered.
                if (!this._ReceiveWaitingMap.TryRemove(cancelWait, out cancelWait))
                {
                    throw new InvalidOperationException("Failed to remove notify token");
                }
            }
        }

        public Task<FmsgMessage> ReceiveMsgAsync()
        {
            return Task.Run(this.ReceiveMsg);
        }

        #endregion
        
        #region FmsgStream Event handlers

        /// <summary>
        /// Stream callbacks may arrive on the stream's own threads. Queuing them here moves every
        /// state change onto the event thread, in the order they arrived.
        /// </summary>
        private void OnFmsgStreamStateChangedEvent(object sender, FmsgStreamStateChangedEventArgs e)
        {
            _EventQueue.Add(new ConnectionStateChangedEvent(e.State, e.Message));
        }

        private void OnFmsgStreamMessageReceivedEvent(object sender, EventArgs e)
        {
            // Casts the sender to the concrete FmsgStream and takes all of its pending messages as
            // one batch event.
            var fmsgStream = (FmsgStream)sender;
            _EventQueue.Add(new MessageReceivedEvent(fmsgStream.ReceiveAll()));
        }

        private void OnFmsgStreamMessageSentEvent(object sender, FmsgStreamSentEventArgs e)
        {
            _EventQueue.Add(new MessageSentEvent(e.Message));
        }

        #endregion

        #region Internal Event handlers
        
        private void OnThreadStartedEvent(ThreadStartedEvent e)
        {
        }
        
        private void OnStopThreadRequestedEvent(StopThreadRequestEvent e)
        {
            // The loop ends after this handler returns, because the next loop check sees the
            // cancelled token.
            _ProcessEventQueueCancellationTokenSource.Cancel();
        }
        
        private void OnConnectEvent(ConnectEvent e)
        {
            StartConnect(e.NetworkAddress, e.Port, e.Encrypted);
        }
        
        private void OnDisconnectEvent(DisconnectEvent e)
        {
            _FmsgStream.Disconnect();
        }
        
        /// <summary>
        /// Any heartbeat reply resets the missed-probe count and moves NotResponding back to
        /// Connected. It does not undo Reconnecting.
        /// </summary>
        private void StrobeHeartBeat()
        {
            _HeartBeatCounter = 0;

            if(this.ClientConnectionState == FmsgClientConnectionState.NotResponding)
            {
                UpdateState(FmsgClientConnectionState.Connected);
            }
        }

        /// <summary>
        /// Uses Environment.TickCount as the tag on the request and restarts the stopwatch, so a
        /// new request replaces the previous one for latency purposes. The counter is incremented
        /// whether or not TrySend succeeds.
        /// </summary>
        private void RequestHeartBeat()
        {
            _LatencyStopwatchStartedAtTick = Environment.TickCount;
            _LatencyStopwatch.Restart();

            _FmsgStream.TrySend(new FmsgHeartBeat
            {
                RequestedAtTick = _LatencyStopwatchStartedAtTick
            }.ToFmsgMessage());
            _HeartBeatCounter++;
        }

        /// <summary>
        /// A null timer means probing has stopped, so a leftover probe event is ignored. In state
        /// Connecting a retry happens only while a Connect call is waiting. Reconnecting always
        /// retries. Connected and NotResponding send a heartbeat and escalate by the thresholds
        /// above. Any state not listed does nothing.
        /// </summary>
        private void OnProbingConnectionEvent(ProbeConnectionEvent e)
        {
            if (_ProbeConnectionTimer == null)
            {
                return;
            }

            switch (this.ClientConnectionState)
            {
                case FmsgClientConnectionState.Connecting:
                    if (_RequestedNewConnection)
                    {
                        StartConnect(NetworkAddr, Port, SecureConnection);
                    }
                    break;
                case FmsgClientConnectionState.Reconnecting:
                    StartConnect(NetworkAddr, Port, SecureConnection);
                    break;
                case FmsgClientConnectionState.Connected:
                case FmsgClientConnectionState.NotResponding:
                    RequestHeartBeat();
                    if (_HeartBeatCounter > UnrespondedHeartbeatsBeforeUnresponsive)
                    {
                        if (_HeartBeatCounter > UnrespondedHeartbeatsBeforeReconnect)
                        {
                            UpdateState(FmsgClientConnectionState.Reconnecting, "Connection not responding for too long, trying to reconnect");
                        }
                        else
                        {
                            UpdateState(FmsgClientConnectionState.NotResponding, "Connection not responding");
                        }
                    }
                    break;
                case FmsgClientConnectionState.Authenticating:
                    break;
            }
        }
        
        /// <summary>
        /// Drops the reference after stopping, which makes the null check in
        /// OnProbingConnectionEvent ignore probe events that were already queued.
        /// </summary>
        private void StopProbingConnectionTimer()
        {
            if (_ProbeConnectionTimer == null)
            {
                return;
            }
            _ProbeConnectionTimer.Stop();
            _ProbeConnectionTimer = null;
        }
        
        /// <summary>
        /// SingleTimerMode sets AutoReset to false, so the timer fires once after 5000 ms and acts
        /// as a delayed retry. ContinuesTimerMode fires every 5000 ms for heartbeats. The Elapsed
        /// handler runs on a thread-pool thread and only enqueues an event.
        /// </summary>
        private void StartProbingConnectionTimer(ProbeTimerModes timerMode)
        {
            // To start with stop it
            StopProbingConnectionTimer();

            // Resetting here gives each new connection or retry a fresh missed-heartbeat count.
            _HeartBeatCounter = 0;
            _ProbeConnectionTimer = new System.Timers.Timer(_ProbeConnectionTimerPeriod);
            _ProbeConnectionTimer.Elapsed += (s, e) => 
            {
                _EventQueue.Add(new ProbeConnectionEvent());
            };
            _ProbeConnectionTimer.AutoReset = timerMode == ProbeTimerModes.ContinuesTimerMode;
            _ProbeConnectionTimer.Start();
        }
        
        /// <summary>
        /// The state is assigned under the lock, and events are raised outside it only when the
        /// value actually changed. A repeated update to the same state raises nothing, and its
        /// message is not delivered. Internal listeners run before public ones, so blocked callers
        /// are woken before user handlers execute.
        /// </summary>
        private void UpdateState(FmsgClientConnectionState newState, string message = "")
        {
            bool stateChanged = false;

            lock (_SyncState)
            {
                if (this.ClientConnectionState != newState)
                {
                    this.ClientConnectionState = newState;
                    stateChanged = true;
                }

                // This runs even when the state is unchanged. Reaching Error, Connected,
                // Disconnected or DisconnectedByEndPoint clears the pending-connect flag, which
                // stops further retries while in state Connecting.
                switch (this.ClientConnectionState)
                {
                    case FmsgClientConnectionState.Error:
                    case FmsgClientConnectionState.Connected:
                    case FmsgClientConnectionState.Disconnected:
                    case FmsgClientConnectionState.DisconnectedByEndPoint:
                        _RequestedNewConnection = false;
                        break;
                }
            }

            if (!stateChanged)
            {
                return;
            }

            var eventArgs = new FmsgClientConnectionStateChangedEventArgs(this.ClientConnectionState, message);
            this.InternalConnectionStateChanged?.Invoke(this, eventArgs);
            this.ConnectionStateChanged?.Invoke(this, eventArgs);
        }

        /// <summary>
        /// Handles a stream error according to the current client state. In Connecting or
        /// Reconnecting it schedules a one-shot retry. From Connected or NotResponding it first
        /// switches to Reconnecting. In any other state it reports Error. For example, after an
        /// error while Connected, the probe 5000 ms later calls StartConnect, and the new stream's
        /// Connecting report is ignored.
        /// </summary>
        private void HandleErrorState(ConnectionStateChangedEvent e)
        {
            switch (this.ClientConnectionState)
            {
                case FmsgClientConnectionState.Connecting:
                    if (_RequestedNewConnection)
                    {
                        StartProbingConnectionTimer(ProbeTimerModes.SingleTimerMode);
                    }
                    break;
                case FmsgClientConnectionState.Reconnecting:
                    StartProbingConnectionTimer(ProbeTimerModes.SingleTimerMode);
                    break;
                case FmsgClientConnectionState.Connected:
                case FmsgClientConnectionState.NotResponding:
                    UpdateState(FmsgClientConnectionState.Reconnecting, "connnection lost, trying to reconnect");
                    StartProbingConnectionTimer(ProbeTimerModes.SingleTimerMode);
                    break;
                default:
                    UpdateState(FmsgClientConnectionState.Error, e.Message);
                    break;
            }
        }

        /// <summary>
        /// Translates stream states into client states. An unknown value throws, which
        /// ProcessEventQueue turns into state Error.
        /// </summary>
        private void OnConnectionStateChangedEvent(ConnectionStateChangedEvent e)
        {
            switch (e.State)
            {
                case FmsgStreamState.Idle:
                    UpdateState(FmsgClientConnectionState.Idle, e.Message);
                    break;
                case FmsgStreamState.Connecting:
                    // Keeps the state at Reconnecting while a retry's new stream reports
                    // Connecting, so listeners see a single Reconnecting phase that lasts until
                    // Connected.
                    if (this.ClientConnectionState != FmsgClientConnectionState.Reconnecting)
                    {
                        UpdateState(FmsgClientConnectionState.Connecting, e.Message);
                    }
                    break;
                case FmsgStreamState.Authenticating:
                    UpdateState(FmsgClientConnectionState.Authenticating, e.Message);
                    break;
                case FmsgStreamState.Connected:
                    UpdateState(FmsgClientConnectionState.Connected, e.Message);
                    // Switches the timer to repeating mode, so from now on a heartbeat goes out
                    // every 5000 ms.
                    StartProbingConnectionTimer(ProbeTimerModes.ContinuesTimerMode);
                    break;
                case FmsgStreamState.Disconnecting:
                    UpdateState(FmsgClientConnectionState.Disconnecting, e.Message);
                    break;
                case FmsgStreamState.Disconnected:
                    // The probe timer is not stopped here, but OnProbingConnectionEvent has no
                    // branch for Disconnected, so later probes do nothing.
                    UpdateState(FmsgClientConnectionState.Disconnected, e.Message);
                    break;
                case FmsgStreamState.DisconnectedEndPoint:
                    // Stopping the timer here means no automatic reconnect follows a close by the
                    // remote end.
                    StopProbingConnectionTimer();
                    UpdateState(FmsgClientConnectionState.DisconnectedByEndPoint, e.Message);
                    break;
                case FmsgStreamState.Error:
                    HandleErrorState(e);
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }
        
        
        private void OnSendMessageEvent(SendMessageEvent e)
        {
            // The result of TrySend is not examined. Completion is reported later by the stream's
            // MessageSent callback.
            _FmsgStream.TrySend(e.Message);
        }

        private void OnMessageSentEvent(MessageSentEvent e)
        {
            // Notify the InternalMessageSent listeners
            var messageSentEventArgs = new FmsgClientConnectionSentMessageEventArgs(e.Message);
            // Internal listeners go first, so the matching SendMsg call is released before public
            // subscribers run.
            this.InternalMessageSent?.Invoke(this, messageSentEventArgs);

            this.MessageSent?.Invoke(this, messageSentEventArgs);
        }

        /// <summary>
        /// Heartbeat replies are handled internally and never reach ReceiveMsg. All other messages
        /// are buffered in arrival order.
        /// </summary>
        private void OnMessageReceivedEvent(MessageReceivedEvent e)
        {
            foreach (var msg in e.Messages)
            {
                if (msg.PayloadType == typeof(FmsgHeartBeat).FullName)
                {
                    var heartbeat = FmsgHeartBeat.From(msg);

                    // Only the reply to the latest request updates the latency, while any
                    // heartbeat resets the counter. For example, if the reply to an earlier
                    // request arrives after a newer one was sent, the tags differ, so the latency
                    // stays the same but the counter still goes to 0.
                    if (heartbeat.RequestedAtTick == this._LatencyStopwatchStartedAtTick)
                    {
                        _LatencyStopwatch.Stop();
                        LastMeasuredLatencyMs = Convert.ToInt32(_LatencyStopwatch.ElapsedMilliseconds);
                    }

                    StrobeHeartBeat();
                }
                else
                {
                    this._ReceivedMessages.Add(msg);
                }
            }
        }
        
        #endregion

        #region IDisposable Members

        /// <summary>
        /// Passes true, which stops the event loop gracefully after the events already queued.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
        }

        /// <summary>
        /// A false argument forces cancellation. The event thread is stopped first, which also runs
        /// SignalAll, so no handler uses the timer or stream while they are torn down.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            this.StopEventProcessorThread(!disposing);
            this.StopProbingConnectionTimer();

            _LatencyStopwatch.Stop();

            if (this._FmsgStream != null)
            {
                DetachAllFmsgStreamEventHandlersAt(_FmsgStream);
                _FmsgStream.Dispose();
            }

            if (disposing)
            {
                GC.SuppressFinalize(this);
            }
        }

        #endregion
    }
    }
