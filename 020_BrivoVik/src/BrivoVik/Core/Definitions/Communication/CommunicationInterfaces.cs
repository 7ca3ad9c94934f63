using System;
using System.Collections.Generic;
using GalveZa.Core.Definitions.Communication.Messages;
using LiveDataConnection.Models;

namespace BrivoVik.Core.Definitions.Communication
{
    public delegate void ErrorReceivedFromHttpEndPointServerHandler(object sender, ErrorReceivedFromHttpEndPointEventArgs e);

    public delegate void ErrorReceivedFromTSServerHandler(object sender, ErrorReceivedFromTSServerEventArgs e);

    /// <summary>
    /// ISocketTSMessageParser and IByteArraySocketTSMessageParser both extend this and each add a
    /// ProcessSocketStream overload, one taking a string and one taking bytes.
    /// </summary>
    public interface IBaseSocketTSMessageParser : IMessageParser
    {
        void HandleSocketConnectionMade(HandleSocketConnectionMadeArgs args);
        void HandleSocketConnectionEnded();
        int Timeout { get; }
    }

    public interface IByteArraySocketTSMessageParser : IBaseSocketTSMessageParser
    {
        /// <summary>
        /// ISocketTSMessageParser declares SendDataToServer with a different argument type, so a
        /// class implementing both interfaces needs explicit interface implementation for at least
        /// one of them.
        /// </summary>
        event EventHandler<SendByteArrayDataToServerEventArgs> SendDataToServer;
        BaseTimingMessage[] ProcessSocketStream(byte[] streamData, string socketID);
    }

    public interface IChromeCDPMessageParser : IMessageParser
    {
        BaseTimingMessage[] ProcessChromeCDPData(string topic, object data);
    }

    public interface ICommunicationInterface
    {
        event EventHandler<CommunicationInterfaceConnectionChangedEventArgs> ConnectionStatusChanged;
        bool StartInterface();
        void StopInterface();
        List<CommunicationInterfaceConnectionStatusChangedItem> ConnectionStatus { get; }
        IMessageParser MessageParser { get; }
    }

    public interface IConfigurableSSLMessageParser
    {
        bool[] UseSsl { get; }
    }

    /// <summary>
    /// ProcessDatabaseStream here and in IServerReadHistoryTSMessageParser differ only by the
    /// options argument, so a class implementing both must provide both overloads.
    /// </summary>
    public interface IDatabaseReplayTSMessageParser : IReplayTSMessageParser
    {
        BaseTimingMessage[] ProcessDatabaseStream(string streamData, string socketID);
    }

    public interface IErrorDescriptionProvider
    {
        string ErrorMessage { get; }
    }

    public interface IFtpWebDAVTSMessageParser : IMessageParser
    {
        event ErrorReceivedFromTSServerHandler ErrorReceivedFromTSServer;
        /// <summary>
        /// The parser is given the client rather than the data, so it does its own listing and
        /// downloading through it.
        /// </summary>
        BaseTimingMessage[] ProcessStream(IHHFtpWebDAVClient anFtpWebDavClient);
        /// <summary>
        /// C# only lets the declaring class raise an event, so this method is how code outside the
        /// parser raises ErrorReceivedFromTSServer.
        /// </summary>
        void RaiseErrorReceivedFromTSServer(string message, string socketId);
        BaseTimingMessage[] ReadEntryList(string[] aListOfFileNames, IHHFtpWebDAVClient anFtpClient);
    }

    public interface IHHFtpWebDAVClient
    {
        WinSCP.Session Session { get; set; }
        WinSCP.SessionOptions SessionOptions { get; set; }
        string[] GetNameListing(string aWorkingDirectory);
        List<IHHFtpWebDAVListItem> GetDetailedListing(string aWorkingDirectory);
        void DownloadFile(string aFileName, string aTargetDirectory);
    }

    public interface IHHFtpWebDAVListItem
    {
        string FullName { get; set; }
        DateTime Modified { get; set; }
    }

    public interface IHTMLScrapeStringRecevier
    {
        void ReceiveString(string aString);
        string GetLatestString();
    }

    public interface IHTMLScrapeTSMessageParser : IMessageParser
    {
        BaseTimingMessage[] ProcessHTMLPage(string aPageHTMl);
    }

    public interface IHttpEndPointMessageParser : IMessageParser
    {
        /// <summary>
        /// HTTP requests go through the callback passed here, so the caller supplies the transport
        /// and the parser holds none of its own.
        /// </summary>
        void Initialize(Func<BaseHttpRequest, BaseHttpResponse> makeRequestCallback);
        event EventHandler<SendTimingMessagesEventArgs> SendTimingMessagesEvent;
        event ErrorReceivedFromHttpEndPointServerHandler ErrorReceivedFromHttpEndPointServer;
        void Start();
        void Stop();
    }

    /// <summary>
    /// Each parser supplies its own Kafka connection, security and offset settings through this
    /// contract.
    /// </summary>
    public interface IKafkaMessageParser : IMessageParser
    {
        BaseTimingMessage[] ProcessKafkaMessage(string topic, string payload, DateTime messageTime);
        bool IsTopicReinitComplete(string topic);
        IReadOnlyList<string> Topics { get; }
        string KafkaConnectionString { get; }
        string KafkaConsumerGroup { get; }
        string KafkaAutoOffsetReset { get; }
        string KafkaClientId { get; }
        string KafkaSaslMechanism { get; }
        string KafkaSaslUsername { get; }
        string KafkaSaslPassword { get; }
        string KafkaSslCaLocation { get; }
        string KafkaSslKeystoreLocation { get; }
        string KafkaSslKeystorePassword { get; }
        IReadOnlyList<string> KafkaSeekEarliestTopics { get; }
        /// <summary>
        /// A TimeSpan, so zero or negative values are not excluded by the type itself.
        /// </summary>
        TimeSpan KafkaCatchUpConsumeTimeout { get; }
        /// <summary>
        /// null means no override is set.
        /// </summary>
        DateTimeOffset? SessionStartTimeOverride { get; }
        TimeSpan SessionStartLookback { get; }
    }

    public interface IMySQLTSMessageParser : IMessageParser
    {
        BaseTimingMessage[] ProcessStream(MySqlConnector.MySqlConnection aConn);
        string GetDateTimeFormatForUser();
    }

    /// <summary>
    /// This mirrors IHttpEndPointMessageParser, but its errors are raised through
    /// ErrorReceivedFromPerugiaServer, so a handler on the other interface's error event does not
    /// receive them.
    /// </summary>
    public interface IPerugiaMessageParser : IMessageParser
    {
        void Initialize(Func<BaseHttpRequest, BaseHttpResponse> makeRequestCallback);
        void SetBaseUri(string baseUri);
        /// <summary>
        /// All three parameters are strings, so passing them in the wrong order still compiles; the
        /// order is event, then championship, then session.
        /// </summary>
        void UpdateIdentifiers(string eventId, string championshipId, string sessionId);
        bool ProcessSessionData(SessioniManifestazione sessionData);
        List<BaseTimingMessage> BuildMessages(TransitiSessione resultsPage, string responseString, DateTime messageTime);
        void UpdateSessionDefinitionSnapshot(SessioniManifestazione sessionData);
        void UpdateManifestazioneDetails(Manifestazione manifestazione);
        void UpdateEntrants(IscrittiGara entrants);
        void EmitMessages(IEnumerable<BaseTimingMessage> messages);
        void NotifyError(string message);
        string CurrentChampionshipId { get; }
        string CurrentSessionId { get; }
        string CurrentEventId { get; }
        string ApiBaseUri { get; }
        event EventHandler<SendTimingMessagesEventArgs> SendTimingMessagesEvent;
        event ErrorReceivedFromHttpEndPointServerHandler ErrorReceivedFromPerugiaServer;
        void Start();
        void Stop();
    }

    public interface IReplayInterface : ICommunicationInterface
    {
        event EventHandler<ReplayFinishedEventArgs> ReplayFinished;
        void PauseReplay();
        void ResumeReplay();
        /// <summary>
        /// Seek targets are doubles in the same units that GetMaxSessionTime returns.
        /// </summary>
        void SeekToSessionTime(double sessionTime);
        double GetMaxSessionTime();
    }

    public interface IReplayTSMessageParser : IMessageParser
    {
        int FastForwardToBeginningOfSession(List<BaseTimingMessage> completeMessageList);
    }

    public interface IRequestSendTimingDataMessageParser
    {
        event EventHandler<RequestSendTimingDataEventArgs> RequestSendTimingData;
    }

    public interface IServerReadHistoryTSMessageParser : IReplayTSMessageParser
    {
        BaseTimingMessage[] ProcessDatabaseStream(string streamData, string socketID, ServerReadHistoryOptions options);
    }

    public interface ISessionTimeMessage
    {
        double SessionTime { get; }
        /// <summary>
        /// A message can carry a SessionTime and still be excluded from replay timing when this is
        /// false.
        /// </summary>
        bool ValidForReplayTimeCalculation { get; }
    }

    public interface ISetSessionStartTimeMessageParser
    {
        DateTime GetSessionStartTime();
        void UpdateSessionStartTime(DateTime aNewTime);
        string GetDateTimeFormatForUser();
    }

    public interface ISignalrMessageParser : IMessageParser
    {
        void HandleSocketConnectionMade();
        void HandleSocketConnectionEnded();
        event EventHandler<SendDataToServerEventArgs> SendDataToServer;
        BaseTimingMessage[] ProcessWebSocketData(string topic, object data);
        Dictionary<string, string[]> GetExpectedMethodsPerHub();
    }

    public interface ISocketServerTSMessageParser : IMessageParser
    {
        event EventHandler<SubmitBaseTimingMessageEventArgs> SubmitBaseTimingMessage;
        int Timeout { get; }
        BaseTimingMessage[] ProcessSocketServerStream(string streamData, string socketID);
    }

    public interface ISocketTSMessageParser : IBaseSocketTSMessageParser
    {
        event EventHandler<SendDataToServerEventArgs> SendDataToServer;
        event ErrorReceivedFromTSServerHandler ErrorReceivedFromTSServer;
        BaseTimingMessage[] ProcessSocketStream(string streamData, string socketID);
    }

    public interface ITandSMessageRecevier
    {
        /// <summary>
        /// Because this is an int, fractional replay speeds cannot be expressed.
        /// </summary>
        int ReplaySpeed { get; set; }
        void AddMessagesToQueue(List<BaseTimingMessage> aListOfMessages);
        void AddSingleMessageToQueue(BaseTimingMessage aMessage);
        bool GetInitializationFlag();
        List<BaseTimingMessage> GetMessagesFromQueue();
        int GetReplaySpeed();
    }

    public interface ITextReplayTSMessageParser : IReplayTSMessageParser
    {
        BaseTimingMessage[] ParseFile(string aFilePath);
    }

    public interface IWebSocketMessageParser : IMessageParser
    {
        void HandleSocketConnectionMade();
        void HandleSocketConnectionEnded();
        event EventHandler<SendDataToServerEventArgs> SendDataToServer;
        BaseTimingMessage[] ProcessWebSocketData(string aWebSocketData);
    }

    /// <summary>
    /// Values are implicit, starting at NotConnected = 0, so inserting a member renumbers every
    /// member after it and breaks any stored or compared integer values.
    /// </summary>
    public enum eCommunicationInterfaceStatus
    {
        NotConnected,
        Connected,
        ConnectionFailedOnDataReceive,
        Connecting,
        ConnectionFailedToInitiate,
        RunningReplay,
        PausedReplay,
        TimedOut,
        TimeOutRetryFailed,
        ErrorFromServer,
        ErrorFromServerRetryFailed,
        ReplayFailed,
        MissingConfiguration,
        ConnectionLost,
        Paused,
        ReplayCompleted,
        ReplaySocketAccepted,
        Running,
        // The names DataDistribution reads and the interfaces send, joined to the states above.
        ConnectingFailed = ConnectionFailedToInitiate,
        ConnectFailed = ConnectionFailedToInitiate,
        ConnectionFailed = ConnectionFailedToInitiate,
        ConnectionTimedOut = TimedOut,
        ConnectTimeout = TimedOut,
        ConnectionRetryFailed = TimeOutRetryFailed,
        ErrorReceived = ErrorFromServer,
        ErrorReceivedFromServer = ErrorFromServer,
        FailedAfterRetry = ErrorFromServerRetryFailed,
        // The names the interfaces set, joined to the state DataDistribution reads: stopped or never
        // started is NotConnected, starting or waiting is Connecting, a server error is ErrorFromServer.
        DISCONNECTED = NotConnected,
        Closed = NotConnected,
        Init = NotConnected,
        Initialized = NotConnected,
        NeverConnected = NotConnected,
        Stopped = NotConnected,
        Inactive = NotConnected,
        Unknown = NotConnected,
        Active = Connected,
        Waiting = Connecting,
        Reconnecting = Connecting,
        StartingUp = Connecting,
        Starting = Connecting,
        AwaitingConnection = Connecting,
        Busy = Connecting,
        WaitingForErrorRecovery = ErrorFromServer,
        InterfaceError = ErrorFromServer,
        Failed = ErrorFromServer,
        ReconnectionAttemptsExhausted = ErrorFromServerRetryFailed,
        FileNotFound = ErrorFromServerRetryFailed,
        ReadTimeOut = TimeOutRetryFailed,
        Retrying = TimeOutRetryFailed,
        ConfigError = ReplayFailed,
        Error = ConnectionFailedToInitiate,
        ConnectionError = ConnectionLost,
        Ok = Running,
    }
}
