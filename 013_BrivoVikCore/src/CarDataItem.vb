' Holds the live per-car state of a timing session (identity, drivers, graph styling, positions
' and gaps, sector and lap timing, pit stops, stints, race estimation and WEC qualifying values),
' mostly exposed as properties whose Browsable attributes decide what a property grid shows. The
' constructor builds one DatabaseSharedMem, wraps it in a SelectResultInbox and passes both to a
' UIUpdateMessageManager. That same inbox is later given to the per-driver XBestAverage managers,
' which are rebuilt whenever ListOfDrivers is assigned. Several getters hand out the backing list,
' dictionary or object itself, so callers share this state and can change it directly. Properties
' that read myBestLap or myCurrentStint need those objects assigned before use.
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

#Region "Global constants"
   ''' <summary>
   ''' One logger shared by every CarDataItem instance, obtained from NLog for the current class and
   ''' typed as the ExtendedLogger wrapper.
   ''' </summary>
   Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
   Private myUIControlID As Guid                                               'Control ID of the Control this item belongs to

#End Region

#Region "Private variables"
   'Store car specific data
   Protected myCarID As String
   Protected myCarNumber As String
   Private myCurrentSessionID As Guid
   'Graphing data
   Protected myCarColor As Drawing.Color
   Private myLineStyle As eDashStyle
   Private myLineWidth As Integer = 2
   Private myMarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle = BeldeVel.ReportGeneration.Globals.eMarkerStyle.Default
   Private myMarkerSize As Integer = 3
   Private myMarkerColour As Drawing.Color = Drawing.Color.Empty

   ''' <summary>
   ''' -1 means that no entry of myListOfDrivers is current; ReinitializeCurrentDriver puts this
   ''' field and myDriverIndexInPits back to that value.
   ''' </summary>
   Private myCurrentDriverIndex As Integer = -1
   ''' <summary>
   ''' Created empty, so ListOfDrivers returns an empty collection before any list is assigned;
   ''' replacing it through the setter also rebuilds myListOfXBestLaptimesForDrivers.
   ''' </summary>
   Private myListOfDrivers As New PropertyGridCollection
   Private myDriverOverridden As Boolean = False

   Private myCurrentCategoryID As String
   Private myCategoryDesc As String
   Public Property IsCustomCategory As Boolean = False


   'Track/pos info
   Private myOriginalTeamName As String = ""
   Private myOriginalCarMake As String = ""
   Private myOverallPosition As Integer
   Private myClassPosition As Integer
   Private myNumberOfLapsLeadOverall As Integer
   Private myNumberOfLapsLeadClass As Integer
   Private myGapToOverallLeader As Double
   Private myGapToClassLeader As Double
   Private myIntervalOverall As Double
   Private myIntervalClass As Double
   Private myNumberOfLapsBehind As Integer
   Private myNumberOfLapsBehindClass As Integer
   Private myIntervalToCarBehindOverall As Double
   Private myIntervalToCarBehindClass As Double


   Private myIsTrackInfoInitialised As Boolean = False
   Protected myLastTimeOfDayOfSectorStripCrossing As Double   'Last TOD at a sector strip accross
   Protected myLastSessionTimeOfSectorStripCrossing As Double 'Last session time at a sector strip accross
   Private myTimeSpentInCurrentSector As Double
   Private myBestTheoreticalLap As Double
   ''' <summary>
   ''' Created at declaration, so BestRollingLap and BestRollingLapItem can be read straight after
   ''' construction.
   ''' </summary>
   Private myBestRollingLap As New BestRollingLapItem
   Private myCurrentRunningLaptime As Double  'Holdsthe curret running laptime

   'Track information
   Private myTrackDefinition As TrackDefinition
   Private mySectorInfoList As List(Of SectorTimeInfo)
   Private myPitSectorInfoList As List(Of SectorTimeInfo)
   Private myNonTrackSectorInfoList As List(Of SectorTimeInfo)
   Private myCurrentSectorIndex As Integer
   Private myPreviousSectorIndex As Integer

   'Speedtrap information
   Private mySpeedTrapList As List(Of SpeedTrapResultsInfo)

   'General track status info
   <Browsable(False)> Public Property CurrentLapID As Guid = Guid.NewGuid
   ''' <summary>
   ''' Field initializers run in declaration order, so this copies the Guid that CurrentLapID was
   ''' just given, and previous and current lap IDs start equal. Moving this line above CurrentLapID
   ''' would leave it at Guid.Empty.
   ''' </summary>
   Dim myPreviousLapID As Guid = CurrentLapID
   ''' <summary>
   ''' Starts True, so IsStartFinishReceived reports a start/finish crossing as received before any
   ''' timing data has been handled.
   ''' </summary>
   Dim myIsStartFinishReceived As Boolean = True
   Private myHasReceivedASectorAfterRaceStart As Boolean = False

   Private myLastLap As Double
   Private myProjectedLap As Double
   ''' <summary>
   ''' Not created at declaration; BestLap, BestLapIn, BestLapElapsedTime and SectorsFromBestLap all
   ''' dereference it, so it must be assigned before any of them is read.
   ''' </summary>
   Private myBestLap As BestLapItem
   Private myNumberOfLapsCompleted As Integer

   'Moving averages
   Private myXBestLapsAverageManager As XBestAverage
   Private myXPercentBestLapsAverageManager As XPercentBestAverage
   ''' <summary>
   ''' Unlike the two average managers beside it, this one is constructed at declaration, so it
   ''' already exists when the constructor body runs.
   ''' </summary>
   Private myMovingLapTimeAverageForCalculation As New MovingAverage("", 5, 3, "", "", "", New String() {}, New String() {}, Nothing, ListSortDirection.Ascending)
   Private myMovingLaptimeAverageManager As MovingAverage

   ''' <summary>
   ''' Holds one XBestAverage per driver, added in the enumeration order of ListOfDrivers; only the
   ''' ListOfDrivers setter clears and refills it.
   ''' </summary>
   Private myListOfXBestLaptimesForDrivers As New List(Of XBestAverage)


   'Elapsed time when the speed trap was crossed already
   Private myCurrentElapsedTime As Double
   Private myCurrentTimeOfDay As Double
   ''' <summary>
   ''' Together with the previous and double-previous fields below, this keeps a three-deep history
   ''' of start/finish elapsed times, each exposed by a matching read-only property.
   ''' </summary>
   Private myStartFinishElapsedTime As Double
   Private myPreviousStartFinishElapsedTime As Double
   Private myDoublePreviousStartFinishElapsedTime As Double
   Private myTimeOfLastStartFinishCrossing As Double
   ''' <summary>
   ''' ListOfStartFinishElapsedTimes returns this list itself, so callers see and can change the
   ''' same instance.
   ''' </summary>
   Private myListOfStartFinishElapsedTimes As New List(Of Double)
   Private myNumberOfCarsPassedOnLap As Integer
   Private myNumberOfCarsPassedByOnLap As Integer
   Private myNumberOfPitstops As Integer = 0
   Private myIsInPits As Boolean = False
   Private myIsOutLap As Boolean = False
   Private myIsInLap As Boolean = False


   'Pit stop info
   Private myLastPitInSessionTime As Double
   Private myLastPitInTimeOfDay As Double
   Private myLastPitOutSessionTime As Double
   Private myLastPitOutTimeOfDay As Double
   Private myLastPitStopTime As Double
   Private myLastPitLap As Integer
   Private myLastPitOutLap As Integer
   Private myTotalPitStopTime As Double = 0
   Private myPitInDriverName As String = ""
   Private myPitOutDriverName As String = ""
   ''' <summary>
   ''' Like myPreviousLapID, this starts equal to the initial CurrentLapID because it is initialised
   ''' after that property.
   ''' </summary>
   Private myInLapID As Guid = CurrentLapID

   Private myCurrentStatus As eCarStatus
   Private myTrackStatus As eTrackStatus = eTrackStatus.Green
   ''' <summary>
   ''' Nullable, so Nothing can be told apart from a recorded elapsed time of 0.
   ''' </summary>
   Private myFinishedElapsedTime As Double? = Nothing


   'Basic graph
   Private Const cBasicGraphNumberOfMeasurements As Integer = 14
   ''' <summary>
   ''' A VB array bound gives the highest index, so this array holds 14 values at indices 0 to 13;
   ''' the stint array below holds 6, at indices 0 to 5.
   ''' </summary>
   Private myBasicGraphCurrentData(cBasicGraphNumberOfMeasurements - 1) As Double
   'Stint graph
   Private Const cStintGraphNumberOfMeasurements As Integer = 6
   Private myStintGraphCurrentData(cStintGraphNumberOfMeasurements - 1) As Double
   Private myGapDataItem As New CarGapDataItem
   Private myDatabaseSharedMem As DatabaseSharedMem
   Private myDbInbox As SelectResultInbox
   Private myCurrentStint As Stint
   Private myListOfCompletedStints As New List(Of Stint)

   Private myListOfGapGraphDataStructures As New List(Of CarGapDataItem)

   Private myRaceFinishEstimationCalculations As New RaceFinishEstimationCalculations

   Private myUIUpdateMessageManager As UIUpdateMessageManager

   'TIme spent in attack mode isnt specific to the attack mode that is currently active
   Private myStartSessionTimeOfAttackMode As Double? = Nothing
   ''' <summary>
   ''' The start time above is nullable, so Nothing can be told apart from a start at session time
   ''' 0.
   ''' </summary>
   Private myNumberOfAttackModesStarted As Integer = 0
   Private myTotalTimeInFinishedAttackModes As Double = 0

   'Power mode that is latched to a lap or pitstop
   Private myLatchedLapPowerMode As Integer = 0

   Dim myNLSPitStopTimesDefinition As NLSPitStopTimesDefinition = Nothing
   Dim myListOfInvalidLaps As New List(Of Integer)
#End Region

#Region "GT Championship String Computations"
   Dim _CarReportName As String
   Private myPowerMode As String
   Private myRemainingP2P As String
   Private myDidJokerLap As Boolean
   ''' <summary>
   ''' JokerLapNumber returns -1 until a value is set.
   ''' </summary>
   Private myJokerLapNumber As Integer = -1
   Private myDidTechnicalPitStop As Boolean


   Public Property CarReportName As String
       Get
           Return _CarReportName
       End Get
       Set(value As String)
           _CarReportName = value
       End Set
   End Property

   Public ReadOnly Property NumberOfLapsBehindClass As Integer
       Get
           Return myNumberOfLapsBehindClass
       End Get
   End Property

   ''' <summary>
   ''' Returns the live list rather than a copy, so callers share state with this instance.
   ''' </summary>
   Public ReadOnly Property ListOfStartFinishElapsedTimes As List(Of Double)
       Get
           Return myListOfStartFinishElapsedTimes
       End Get
   End Property

   ''' <summary>
   ''' ExpandableObjectConverter lets a property grid expand the driver collection into its items
   ''' instead of showing it as one value.
   ''' </summary>
   <TypeConverter(GetType(ExpandableObjectConverter))>
   Public Property ListOfDrivers As PropertyGridCollection
       Get
           Return myListOfDrivers
       End Get
       Set(ByVal Value As PropertyGridCollection)
           ' Managers are rebuilt only in this setter, so a driver added to the collection later
           ' through the getter gets no XBestAverage manager.
           myListOfDrivers = Value

           'Clear up driver xbest managers as well
           myListOfXBestLaptimesForDrivers.Clear()


           'Rebuild driver xbest managers
           For Each DriverItem In myListOfDrivers
               ' Each manager filters on this car's ID, an empty session ID and the driver's ID,
               ' given in the same order as the names CarID, SessionID and DriverID, and reads
               ' through the shared myDbInbox. myCarID must be set first, because ToString is
               ' called on it. With two drivers, two managers are added, in list order.
               myListOfXBestLaptimesForDrivers.Add(New XBestAverage("Lap", 1, "LapNumber", "Laptime", "LapTable", {myCarID.ToString, "", DriverItem.DriverID}, {"CarID", "SessionID", "DriverID"}, myDbInbox, ListSortDirection.Ascending, True, True))
           Next


       End Set
   End Property

   ''' <summary>
   ''' Read-only here; myCarID is Protected, so only this class or a derived type can set it.
   ''' </summary>
   <Browsable(False)> Public ReadOnly Property CarID() As String
       Get
           Return myCarID
       End Get
   End Property

   <Browsable(False)> Public Property CarNumber() As String
       Get
           Return myCarNumber
       End Get
       Set(ByVal Value As String)
           myCarNumber = Value
       End Set
   End Property

   ''' <summary>
   ''' The Browsable(True) values in this region appear in a property grid alongside the graphing
   ''' settings.
   ''' </summary>
   <Browsable(True)>
   Public Property PowerMode As String
       Set(value As String)
           myPowerMode = value
       End Set
       Get
           Return myPowerMode
       End Get
   End Property

   <Browsable(True)>
   Public Property RemainingP2P As Integer
       Set(value As Integer)
           myRemainingP2P = value
       End Set
       Get
           Return myRemainingP2P
       End Get
   End Property

   <Browsable(True)>
   Public Property DidJokerLap As Boolean
       Set(value As Boolean)
           myDidJokerLap = value
       End Set
       Get
           Return myDidJokerLap
       End Get
   End Property

   <Browsable(True)>
   Public Property JokerLapNumber As Integer
       Set(value As Integer)
           myJokerLapNumber = value
       End Set
       Get
           Return myJokerLapNumber
       End Get
   End Property

   <Browsable(True)>
   Public Property DidTechnicalPitStop As Boolean
       Set(value As Boolean)
           myDidTechnicalPitStop = value
       End Set
       Get
           Return myDidTechnicalPitStop
       End Get
   End Property
#End Region

#Region "Private graphing data"
   ''' <summary>
   ''' Browsable(True) graphing properties are shown in a property grid, and because they have
   ''' setters they can be edited there.
   ''' </summary>
   <Browsable(True)> Public Property CarColor() As Drawing.Color
       Get
           Return myCarColor
       End Get
       Set(ByVal Value As Drawing.Color)
           myCarColor = Value
       End Set
   End Property

   <Browsable(True)> Public Property LineStyle() As eDashStyle
       Get
           Return myLineStyle
       End Get
       Set(ByVal Value As eDashStyle)
           myLineStyle = Value
       End Set
   End Property

   <Browsable(True)> Public Property LineWidth() As Integer
       Get
           Return myLineWidth
       End Get
       Set(ByVal Value As Integer)
           myLineWidth = Value
       End Set
   End Property

   <Browsable(True)> Public Property MarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle
       Get
           Return myMarkerStyle
       End Get
       Set(ByVal Value As BeldeVel.ReportGeneration.Globals.eMarkerStyle)
           myMarkerStyle = Value
       End Set
   End Property

   <Browsable(True)> Public Property MarkerSize() As Integer
       Get
           Return myMarkerSize
       End Get
       Set(ByVal Value As Integer)
           myMarkerSize = Value
       End Set
   End Property

   <Browsable(True)> Public Property MarkerColour() As Drawing.Color
       Get
           Return myMarkerColour
       End Get
       Set(ByVal Value As Drawing.Color)
           myMarkerColour = Value
       End Set
   End Property

#End Region

#Region "General car details"
   <Browsable(False)> Public ReadOnly Property OriginalCarMake As String
       Get
           Return myOriginalCarMake
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property OriginalTeamName As String
       Get
           Return myOriginalTeamName
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property CurrentCategoryID As String
       Get
           Return myCurrentCategoryID
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property CategoryName As String
       Get
           Return myCategoryDesc
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property CurrentStatus As eCarStatus
       Get
           Return myCurrentStatus
       End Get
   End Property

   <Browsable(False)> Public Property NumberOfLapsCompleted As Integer
       Get
           Return myNumberOfLapsCompleted
       End Get
       Set(value As Integer)
           myNumberOfLapsCompleted = value
       End Set
   End Property

   <Browsable(False)> Public ReadOnly Property BestLap As Double
       Get
           Return myBestLap.BestTime
       End Get
   End Property

   'Account for second best
   <Browsable(False)> Public Property SecondBestLap As Double = Double.MaxValue

   Private myTyreManufacturerName As String = ""

   <Browsable(False)> Public ReadOnly Property BestLapElapsedTime As Double
       Get
           ' Double.MaxValue from the best lap item becomes 0, so callers never get that huge
           ' value. For example, MaxValue gives 0 and 3605.2 gives 3605.2.
           If myBestLap.BestLapElapsedTime = Double.MaxValue Then
               Return 0
           Else
               Return myBestLap.BestLapElapsedTime
           End If
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property SectorsFromBestLap As BestLapBestSectorsInformation
       Get
           Return myBestLap.GetBestLapBestSectorsInformation
       End Get
   End Property

#End Region

#Region "Positional info"
   '-----------------------------------
   ' Timing info
   '-----------------------------------
   <Browsable(False)> Public ReadOnly Property TheoreticalBestLap As Double
       Get
           Return myBestTheoreticalLap
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property BestLapIn As Integer
       Get
           Return myBestLap.BestLapIn
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property LastLap As Double
       Get
           Return myLastLap
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property ProjectedLap As Double
       Get
           Return myProjectedLap
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property ElapsedTime As Double
       Get
           Return myCurrentElapsedTime
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property CurrentTimeOfDay As Double
       Get
           Return myCurrentTimeOfDay
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property StartFinishElapsedTime As Double
       Get
           Return myStartFinishElapsedTime
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property PreviousStartFinishElapsedTime As Double
       Get
           Return myPreviousStartFinishElapsedTime
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property DoublePreviousStartFinishElapsedTime As Double
       Get
           Return myDoublePreviousStartFinishElapsedTime
       End Get
   End Property


   <Browsable(False)> Public ReadOnly Property CurrentSectorIndex As Integer
       Get
           Return myCurrentSectorIndex
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property PreviousSectorIndex As Integer
       Get
           Return myPreviousSectorIndex
       End Get
   End Property

   ''' <summary>
   ''' Resets the current and pit driver indices to -1 and leaves the driver list and its
   ''' XBestAverage managers unchanged.
   ''' </summary>
   Public Sub ReinitializeCurrentDriver()
       myCurrentDriverIndex = -1

       myDriverIndexInPits = -1
   End Sub

   <Browsable(False)> Public ReadOnly Property Position As Integer
       Get
           Return myOverallPosition
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property PositionInClass As Integer
       Get
           Return myClassPosition
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property NumberOfPitStops As Integer
       Get
           Return myNumberOfPitstops
       End Get
   End Property

   ''' <summary>
   ''' The only one of IsInPits, IsOutLap and IsInLap with a public setter, so outside code can
   ''' change it directly.
   ''' </summary>
   <Browsable(False)> Public Property IsInPits As Boolean
       Get
           Return myIsInPits
       End Get
       Set(value As Boolean)
           myIsInPits = value
       End Set
   End Property

   <Browsable(False)> Public ReadOnly Property IsOutLap As Boolean
       Get
           Return myIsOutLap
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property IsInLap As Boolean
       Get
           Return myIsInLap

       End Get
   End Property

   '-----------------------------------
   ' Sector/Speeedtrap info
   '-----------------------------------

   <Browsable(False)> Public ReadOnly Property LastTimeOfDayOfSectorStripCrossing As Double
       Get
           Return myLastTimeOfDayOfSectorStripCrossing
       End Get
   End Property

   <Browsable(False)> Public ReadOnly Property LastSessionTimeOfSectorStripCrossing As Double
       Get
           Return myLastSessionTimeOfSectorStripCrossing
       End Get
   End Property

   ''' <summary>
   ''' StintIndex minus one: a current stint with index 3 reports 2 completed. myCurrentStint must
   ''' be assigned, or reading this throws.
   ''' </summary>
   Public ReadOnly Property NumberOfStintsCompleted() As Integer
       Get
           Return myCurrentStint.StintIndex - 1
       End Get
   End Property

   'Lap
   Public ReadOnly Property IsStartFinishReceived As Boolean
       Get
           Return myIsStartFinishReceived
       End Get
   End Property

   Public ReadOnly Property PreviousLapID() As Guid
       Get
           Return myPreviousLapID
       End Get
   End Property

   Public ReadOnly Property NumberOfPositionsGainedLastLapOverall As Integer
       Get
           Return myNumberOfPositionsGainedLastLapOverall
       End Get
   End Property

   ''' <summary>
   ''' Both crossing orders use -1 as the value before any order is assigned.
   ''' </summary>
   Public Property SafetyCarCrossingOrder() As Integer = -1
   Public Property SafetyCarWaveByAllowed As Boolean = False

   Public Property CrossingOrder As Integer = -1
#End Region

#Region "Property values for basic graph"
   Public ReadOnly Property BestRollingLapItem As BestRollingLapItem
       Get
           Return myBestRollingLap
       End Get
   End Property

   Public ReadOnly Property BestRollingLap() As Double
       Get
           Return myBestRollingLap.CurrentBestRollingLap
       End Get
   End Property

   Public ReadOnly Property LatchedLapPowerMode() As Integer
       Get
           Return myLatchedLapPowerMode
       End Get
   End Property
#End Region

   ''' <summary>
   ''' Exposes myHasReceivedASectorAfterRaceStart under a different name; the flag starts False and
   ''' can be set from outside.
   ''' </summary>
   Public Property HasCrossedASectorAfterRaceStart As Boolean
       Get
           Return myHasReceivedASectorAfterRaceStart
       End Get
       Set(ByVal value As Boolean)
           myHasReceivedASectorAfterRaceStart = value
       End Set
   End Property

   Private myHasFixedPosition As Boolean = False
   Private _TelemetryRegister As New Dictionary(Of String, Double)

   Private myDriverWasSetInPits As Boolean = False
   Private myDriverIndexInPits As Integer = -1
   Private currentDriverNameString As String = ""
   Private myLastElapsedTime_BasicTimeCrossingMessage As Double = 0
   Private myLastLapTime_BasicTimeCrossingMessage As Double = 0
   ''' <summary>
   ''' The WEC qualifying times start at Double.MaxValue, so any finite time recorded later compares
   ''' lower.
   ''' </summary>
   Private myWECQualiTime As Double = Double.MaxValue
   Private myIsWECResultValid As Boolean = False
   Private myProjectedWECQualiTime As Double = Double.MaxValue
   Private myWECQualiTimeRequiredForPoleOverall As Double = Double.MaxValue
   Private myWECQualiTimeRequiredForPoleClass As Double = Double.MaxValue
   Private myListOfRedTrackStatusses As New List(Of CurrentTrackStatusRecord)
   Private myStintsDrivingTimeLookUp As New Dictionary(Of Guid, Double)
   Private myLastStartFinishPosition As Integer = 0
   Private myNumberOfPositionsGainedLastLapOverall As Integer = 0
   Private myListOfSectorUIUpdateMessages As New List(Of SectorUIUpdateMessage)
   Private myListOfSpeedTrapUIUpdateMessages As New List(Of SpeedTrapUIUpdateMessage)
   Private myInDriverName As String = ""
   Private myPitInDrivingTimeHandled As Boolean = False
   Private myLastStopIsFuelOnly As Boolean = False
   Private myTrackStatusAtLastPitstop As eTrackStatus = eTrackStatus.Green
   Private myListOfDBInsertMessages As New List(Of DB_AbstractInsertionMessage)
   ''' <summary>
   ''' A new Guid for each instance, so every CarDataItem has its own client ID.
   ''' </summary>
   Private myClientID As Guid = Guid.NewGuid
   Private myRoutingList As New List(Of DbDataRoutingInfo)
   Private myTransactionIDList As New List(Of Guid)
   Public Event GapGraphDatabaseRecoveryCompleted As GapGraphDatabaseRecoveryCompletedEventHandler
   Private myEstimatedRaceResult As EstimatedRace
   Private myEstimatedRaceResultAlternate As EstimatedRace
   Private myRaceProjectionSettingsContainer As New RaceProjectionSettingsContainer
   Private myNumberOfGreenLapsInLongestStint As Integer = Integer.MinValue
   Private myNumberOfYellowLapsInLongestStint As Integer = Integer.MaxValue
   Private myNumberOfStintsInCalculation As Integer = 0
   Private myAveragePitStopLength As Double = 0
   Private myNumberOfPitStopsInCalculation As Integer = 0
   Private myEstimatedNumberOfLapsInAStint As Integer = Integer.MaxValue
   Private myEstimatedFinishingPosition As Integer = Integer.MaxValue
   Private myEstimatedGapToLeaderAtEnd As Double = Double.MaxValue
   Private myELMSGTCDecimalNumberOfLapsLeftInCurrentStint As Double = 0
   Private myELMSGTCAdditionalInfo As String = ""
   Private myListOfGapsBehind As New Dictionary(Of String, GapInformationItem)
   Private myTrackLimitsCounter As New Dictionary(Of String, Integer)
   Private myTrackLimitsSessionTime As New List(Of Double)
   ''' <summary>
   ''' A HashSet, so adding an index that is already present has no effect, whereas the session-time
   ''' list above keeps duplicates.
   ''' </summary>
   Private myTrackLimitsIndices As New HashSet(Of Integer)

   ''' <summary>
   ''' Protected, so it can be called only from within this class or a derived type. Field
   ''' initializers have already run when this body starts, so the lists declared above already
   ''' exist.
   ''' </summary>
   Protected Sub New()
       ' Order matters: the inbox needs the shared memory and the UI manager needs both, so
       ' creating the manager first would pass it Nothing.
       myDatabaseSharedMem = New DatabaseSharedMem
       myDbInbox = New SelectResultInbox(myDatabaseSharedMem)
       ' The manager gets a new plain Object, an empty car list that does not contain this
       ' instance, an empty category list and a new settings container, none of them shared with
       ' other cars.
       myUIUpdateMessageManager = New UIUpdateMessageManager(myDbInbox, myDatabaseSharedMem, New Object, New List(Of CarDataItem), New BindingList(Of CategoryCorrelationItem), New StatisticsSettingsContainer)
   End Sub

   Public ReadOnly Property HasFixedPosition As Boolean
       Get
           Return myHasFixedPosition
       End Get
   End Property

   ''' <summary>
   ''' Returns the dictionary itself. Writing to an existing key through its indexer replaces the
   ''' stored value rather than adding a second entry.
   ''' </summary>
   Public ReadOnly Property TelemetryRegister As Dictionary(Of String, Double)
       Get
           Return _TelemetryRegister
       End Get
   End Property
End Class
