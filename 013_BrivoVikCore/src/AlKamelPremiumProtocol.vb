Imports System.Threading
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.FileSystemAbstraction
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.ReportGeneration

Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Api
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums


Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq

''' <remarks>This class is classified as a Message Parser as it is used only for the reverse engineering of al kamel protocols and data capture.
''' This will only use the Historical Timing mode as the developer A2A manager for this service will send you a package namely: aMessagefromWS
''' This message package will contain the message type and the message itself in the form of a string, so please package historical timing files like so. <vbcrlf/></remarks>
<TSMessageParserAttribute("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}", "Al Kamel V2", "1.0.0", IsResetScoreboardRequiredWhenReadHistory:=True)>
Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser, IConfigurableSSLMessageParser

#Region "Global Definitions"
    'Global Declarations
    ''' <summary>
    ''' Logger properties
    ''' </summary>
    Private Shared ReadOnly logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))
    '***** TIMINGSERVICE SPECIFIC VARIABLES ***** 
    Private _combineGTD As Boolean = False ' For Now
    ''' <summary>
    ''' Both pit options default to False, which leaves pit crossings as they arrive.
    ''' </summary>
    Private _throttleSFCrossingsInPits As Boolean = False ' default behaviour
    Private _blockLoopCrossingsInPits As Boolean = False ' default behaviour
    Private _addGroupToCategory As Boolean = True ' default behaviour
    Private myCars As New List(Of AlKamelPremimumCar)
    Protected myDoubleFeedManager As New AlKamelPremiumDoubleFeedManager
    Private myConnectionOptions As CommunicationInterfaceOptions = Nothing
    Private myUsername As String = ""
    Private myPassword As String = ""
    Protected myGPSType As String = "rgps" ' default setting
    Private myIsDatabaseReplay As Boolean = False
    Protected myIsFileReplay As Boolean = False
    Private myStopTimer As Boolean = False
    Private myHeartbeatTimer As Timer
    Private myHeartbeatInterval As Integer = 4000
    Protected myCurrentSessionName As String = ""
    ''' <summary>
    ''' Starts at Double.MaxValue so that any real session time compares lower than it.
    ''' </summary>
    Protected mySessionStartTime As Double = Double.MaxValue
    Private myLoopIndexNameDictionary As New Dictionary(Of Integer, String)
    Private myHistoricalMessagesCollection As New List(Of MessageWrapper)
    Protected myCategoryAlias As CategoryAlias ' default behaviour Does Not change the Category
    Protected myReadHistoryMode As eReadHistory = eReadHistory.False
    Private myIsFullTimingRequired As Boolean = False
    Private mySaveReplay As Boolean = True
    Private mySubscribeToX2 As Boolean = True 'For Now
    Private mySubscribeToFiaWEC As Boolean = True
    Private mySubscribeToTyres As Boolean = True
    Private myRecordGPS As Boolean = False
    Protected _isSpeedTrapDefined As Boolean = True
    ''' <summary>
    ''' A HashSet ignores a key that is added twice.
    ''' </summary>
    Private myLapsHashSet As New HashSet(Of String)
    ''' <summary>
    ''' Starts at Double.MinValue so that the first received time is always greater and is never
    ''' treated as already fed.
    ''' </summary>
    Private myLastRaceControlMessageTime As Double = Double.MinValue ' Helps to avoid feeding the same message several times
    Private myLastFlagMessageTime As Double = Double.MinValue ' Helps to avoid feeding the same message several times
    Private myHasReceivedFinishFlag As Boolean = False
    ''' <summary>
    ''' Same Double.MinValue start, so the first flag time seen during read history always counts as
    ''' newer.
    ''' </summary>
    Private myReadHistoryMaxSessionTime As Double = Double.MinValue 'When doing a read history we're flooded with flag times so we need to track the sequence.
    Private myLastRaceContolMessage As String = ""
    ''' <summary>
    ''' Same Double.MinValue start as the other last-time fields.
    ''' </summary>
    Private myLastWeatherMessageTime As Double = Double.MinValue
    Private myDefaultCategoryName As String = "Unknown" 'Used when the feed does not provide a category
    Protected myUseSsl As Boolean = True
    Private myListOfLoopsToExclude As New List(Of String) 'used to exclude loops if needed
    ' ******* Session Properties ********
    Private mySessionLength As Integer = -1
    ''' <summary>
    ''' -1 cannot be a real length or lap count, so it marks these as not yet set.
    ''' </summary>
    Private myInitialSessionLength As Integer = -1
    Private myNumberOfLaps As Integer = -1
    ''' <summary>
    ''' Defaults to 3 until something else sets it.
    ''' </summary>
    Private myNumberOfSectors As Integer = 3 'Al kamel has 3 sectors
    Private myNumberOfRemainingLaps As Integer = -1
    Private myStoppedSeconds As Integer = 0
    Private mySessionName As String = ""
    Private mySessionDbId As String = ""
    Private mySessionType As eSessionType = eSessionType.Unknown
    Private myUTCOffset As Double = 0
    Private myIsLeMans As Boolean = False


    ' ***** Track Limits Warning Data Capture ***** 
    Private myDictOfInvalidedLaps As New Dictionary(Of String, List(Of Integer)) ' key= competitor , value=lap number    

    ' ********* Data collected on VPN *********
    ''' <summary>Used to track whether we should reset the session when we receive Null Timing from Al Kamel</summary>
    Private myResetSessionOnNullTiming As Boolean = False

    ''' <summary>Flag to track whether we have queued for a timing null reset on the next passing message</summary>
    Private myIsNullTimingResetPending As Boolean = False

    ' ******* TRACK LIMITS time values of car status passing through select loop *******
    Private myPendingTrackLimitsMessages As New List(Of JObject)
    Private myTrackLimitsByIndex As New Dictionary(Of String, TrackLimitEntry)
    ''' <summary>
    ''' Starts at 0 for each new instance.
    ''' </summary>
    Private myNextTrackLimitWarningIndex As Integer = 0

    ' ****** Track Loops *****
    ''' <summary>
    ''' The basic loops required for all sessions. Browse for the correct loop in DeviceProperties and add all loops that are required for generating sectors
    ''' </summary>
    ''' <remarks>This field used to be a static but that meant that sometimes when we opened multiple controls on viewer mode we generated multiple loops.
    ''' This is now becoming a class level field.</remarks>
    Private myTrackLoops As New List(Of LoopInfo)

#End Region

#Region "Communication Interface Implementation"
    ''' <summary>
    ''' Fixed at 25000 whatever the connection options say. That is 6.25 times the default heartbeat
    ''' interval of 4000, so if either value changes, heartbeats must still come well inside this
    ''' timeout.
    ''' </summary>
    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 25000
        End Get
    End Property
    ''' <summary>
    ''' A new one-element array is built from myUseSsl on every read, so a caller that changes the
    ''' array does not change the setting.
    ''' </summary>
    Public Overridable ReadOnly Property UseSsl As Boolean() Implements IConfigurableSSLMessageParser.UseSsl
        Get
            Return {myUseSsl}
        End Get
    End Property
    ''' <summary>
    ''' This must stay equal to the GUID in the TSMessageParserAttribute on this class. Derived
    ''' classes can override it.
    ''' </summary>
    Protected Overridable Property PROTOCOL_ID As Guid = Guid.Parse("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}")

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

#Region "List Of Micro Sectors"

    ''' <summary>Contains only Al Kamel active microsector Definitions. If your microsector is inactive add the ID to the IgnoreMicrosectors Call up List </summary>
    Private myListOfMicroSectorDefinitions As New List(Of MicroSectorDefinition)

    ''' <summary>
    ''' Both micro-sector options default to False.
    ''' </summary>
    Private myUseMicroSectorsAsMainSectors As Boolean = False
    Private myAutoGenerateMicroSectors As Boolean = False
#End Region

#End Region

#Region "Properties"
    ''' <summary>Holds the Received Messages Collection</summary>
    Private myMessageReceiveBuffer As New StringReceiveBuffer(vbCrLf)

    Protected myHasReceivedReadHistory As Boolean = False
    Private myHasReceivedTimingMessage As Boolean = False
    Private myHasReceivedWeatherMessage As Boolean = False
    Private Shared myJsonSerializationOptions As New JsonSerializerSettings With {' *** THis member is no longer used keeping it for reference **** 
              .Formatting = Newtonsoft.Json.Formatting.None,
              .TypeNameHandling = TypeNameHandling.None
        }

    Private myWaitingLiveObjects As New List(Of JObject)
    ''' <summary>
    ''' Constant, so every instance uses the same standings type.
    ''' </summary>
    Private Const STANDINGS_TYPE_TO_USE As String = "active"
#End Region

    Public Sub New()
        MyBase.New()
        ' Every constructor creates myCategoryAlias, so it is never Nothing once construction
        ' ends.
        myCategoryAlias = New CategoryAlias()
    End Sub
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New()
        myCategoryAlias = New CategoryAlias()
        Me.InitializeConnectionOptions(aConnectionOptions)
    End Sub
    ''' <summary>
    ''' VB runs field initializers after MyBase.New, so this assignment overrides the default of
    ''' True set by the field.
    ''' </summary>
    Protected Sub New(isSpeedTrapDefined As Boolean)
        MyBase.New()
        Me._isSpeedTrapDefined = isSpeedTrapDefined
        myCategoryAlias = New CategoryAlias()
    End Sub
    ''' <summary>
    ''' Same order as above. myCategoryAlias is created before InitializeConnectionOptions runs.
    ''' </summary>
    Protected Sub New(isSpeedTrapDefined As Boolean, aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New()
        Me._isSpeedTrapDefined = isSpeedTrapDefined
        myCategoryAlias = New CategoryAlias()
        Me.InitializeConnectionOptions(aConnectionOptions)
    End Sub

    ''' <summary>
    ''' Derived classes override this. The default of 1 leaves values unchanged.
    ''' </summary>
    Protected Overridable Property TopSpeedConversionFactor As Double = 1

#Region "MESSAGE VERIFICATION"
    Private _pingCounter As Integer = 0
#End Region

End Class
