' Holds one driver's live state for a car in a session and exposes it for display and for building
' UI update messages. DriverDataItem keeps two driving-time totals: a raw total that every
' completed lap adds to, and a corrected total that laps can be kept out of or that can be
' overwritten from outside. Each change to the corrected total recomputes the time left to the
' maximum and minimum driving limits. Lap, sector and speed trap bests are delegated to per-index
' best-time holders. The two sorters order cars for standings, and the last class pairs a function
' result with the car it updated.
Imports System.ComponentModel
Imports System.Drawing
Imports BrivoVik.Core.Definitions

Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages


<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class DriverDataItem
    Inherits BaseCompetitorItem

    ''' <summary>
    ''' Driver key. It is also the last value of the base class's CarID/SessionID/DriverID filter,
    ''' and it is reused when the session changes.
    ''' </summary>
    Private myID As String

    ''' <summary>
    ''' Starts empty, so a driver built with the short constructor reports an empty categorisation
    ''' until the property is set.
    ''' </summary>
    Private myDriverCategorisation As String = ""

    Private myLineType As BeldeVel.Core.NETStandard.Enums.eDashStyle

    Private myLineWidth As Integer = 2

    Private myColor As System.Drawing.Color

    Private myMarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle = BeldeVel.ReportGeneration.Globals.eMarkerStyle.None

    Private myMarkerSize As Integer = 3

    Private myMarkerColour As System.Drawing.Color = System.Drawing.Color.Empty

    Private myFirstName As String

    Private myLastName As String

    Private myLastLap As Double

    ''' <summary>
    ''' Baseline driving time that both totals restart from on every reset and whenever this value
    ''' is assigned.
    ''' </summary>
    Private myInitialDrivingTime As Double = 0.0

    ''' <summary>
    ''' Total that the limit calculations use. It moves with laps unless blocked, and
    ''' RefreshDrivingTime can overwrite it outright.
    ''' </summary>
    Private myCorrectedDrivingTime As Double = 0.0

    ''' <summary>
    ''' Sum of the baseline plus every lap passed to HandleEndOfLap. Nothing ever blocks it or
    ''' overwrites it, apart from resets.
    ''' </summary>
    Private myRawDrivingTime As Double = 0.0

    ''' <summary>
    ''' Stays Nothing while the matching limit property has no value. Otherwise it holds the
    ''' remaining time, clamped at zero.
    ''' </summary>
    Private myTimeToReachMinDrivingTime As Double? = Nothing
    Private myTimeUntilMaxDrivingTime As Double? = Nothing
    Private myTimeUntilViolate4in6DrivingTime As Double? = Nothing

    Public Property TimeToGetBackInCarForFourHourStint As Double?

    Public Property ElapsedTimeCanFinishRaceWithNoDriverChange As Double?

    Public Property TrackLimitsCounter As New Dictionary(Of String, Integer)

    Public ReadOnly Property TimeToReachMinDrivingTime As Double?
        Get
            Return myTimeToReachMinDrivingTime
        End Get
    End Property

    Public ReadOnly Property TimeUntilMaxDrivingTime As Double?
        Get
            Return myTimeUntilMaxDrivingTime
        End Get
    End Property

    Private myTopSpeedSectorInfoList As New List(Of SectorTimeInfo)
    Private mySpeedTrapList As New List(Of SpeedTrapResultsInfo)

    ''' <summary>
    ''' Setting either limit does not recompute the derived remaining times by itself. They update
    ''' on the next InitialDrivingTime assignment, corrected-time update, RefreshDrivingTime call or
    ''' reset.
    ''' </summary>
    Public Property MaxDrivingTime As Double?
    Public Property MinDrivingTime As Double?

    Private myIsActivated As Boolean = False

    Private myIsCoDriver As Boolean = False

    <Browsable(False)>
    Private myDriverRestTime As Double = Double.MaxValue

    Private myDrivingTimeInLast6Hours As Double = 0.0

    Public Property InitialDrivingTime As Double
        Get
            Return myInitialDrivingTime
        End Get
        Set
            ' Assigning a baseline discards any accumulated time. For example, setting 3600 after
            ' 1200 s of laps leaves both totals at 3600.
            myInitialDrivingTime = Value
            myCorrectedDrivingTime = myInitialDrivingTime
            myRawDrivingTime = myInitialDrivingTime
            RefreshTimeLimitCalculations()
        End Set
    End Property

    <DisplayName("Activated")>
    Public Property IsActivated As Boolean
        Get
            Return myIsActivated
        End Get
        Set
            myIsActivated = Value
        End Set
    End Property

    <DisplayName("CoDriver")>
    Public Property IsCoDriver As Boolean
        Get
            Return myIsCoDriver
        End Get
        Set
            myIsCoDriver = Value
        End Set
    End Property

    <Browsable(True), DisplayName("Name")>
    Public ReadOnly Property LastName As String
        Get
            Return myLastName
        End Get
    End Property

    <Browsable(False), DisplayName("First Name")>
    Public Property FirstName As String
        Get
            Return myFirstName
        End Get

        Set
            myFirstName = Value
        End Set
    End Property

    <Browsable(False), DisplayName("Driver Categorisation")>
    Public Property DriverCategorisation As String
        Get
            Return myDriverCategorisation
        End Get

        Set
            ' Assigning the marker literal or an empty string is ignored, so the previous
            ' categorisation survives. Both constructors and the message builder pass through this
            ' check.
            If Not (value = "%^&*&^%" OrElse value = "") Then
                myDriverCategorisation = value
            End If
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property DriverID As String
        Get
            Return myID
        End Get
    End Property

    <DisplayName("Colour")>
    Public Property DriverColor As Color
        Get
            Return myColor
        End Get
        Set
            myColor = Value
        End Set
    End Property

    <Browsable(True)>
    Public Property MarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle
        Get
            Return myMarkerStyle
        End Get
        Set
            myMarkerStyle = Value
            OxyPlotHelpers.ConvertMarkerStyle(myMarkerStyle)
        End Set
    End Property

    <Browsable(True)>
    Public Property MarkerSize As Integer
        Get
            Return myMarkerSize
        End Get
        Set
            myMarkerSize = Value
        End Set
    End Property

    <Browsable(True)>
    Public Property MarkerColour As Color
        Get
            Return myMarkerColour
        End Get
        Set
            myMarkerColour = Value
            OxyPlotHelpers.GetOxyColor(myMarkerColour)
        End Set
    End Property

    <Browsable(True), DisplayName("Line Style")>
    Public Property LineType As BeldeVel.Core.NETStandard.Enums.eDashStyle
        Get
            Return myLineType
        End Get

        Set
            If Not value = myLineType Then
                myLineType = value
                EnumConversions.ConvertHHDashToOxyLineStyle(myLineType)
            End If

        End Set
    End Property


    <Browsable(True), DisplayName("Line Width")>
    Public Property LineWidth As Integer
        Get
            Return myLineWidth
        End Get
        Set
            If Not value = myLineWidth Then
                myLineWidth = value
            End If
        End Set
    End Property

    Public ReadOnly Property DriverRestTime As Double
        Get
            Return myDriverRestTime
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property DrivingTime As Double
        Get
            Return myRawDrivingTime
        End Get

    End Property

    <Browsable(False)>
    Public ReadOnly Property CorrectedDrivingTime As Double
        Get
            Return myCorrectedDrivingTime
        End Get

    End Property

    <Browsable(False)>
    Public ReadOnly Property DrivingTimeInLast6Hours As Double
        Get
            Return myDrivingTimeInLast6Hours
        End Get
    End Property

    Public Property TimeUntilViolate4in6DrivingTime As Double?
        Get
            Return myTimeUntilViolate4in6DrivingTime
        End Get
        Set(value As Double?)
            myTimeUntilViolate4in6DrivingTime = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the driver with base-class filter columns CarID, LapTable.SessionID and DriverID,
    ''' bound to the car, the session Guid as text, and the driver ID. The driver starts activated
    ''' and not a co-driver.
    ''' </summary>
    Public Sub New(aFirstName As String, aLastName As String, aColor As Color, anId As String, aLineType As BeldeVel.Core.NETStandard.Enums.eDashStyle, aUIUpdateManager As UIUpdateMessageManager,
                   aDBInbox As SelectResultInbox, aCarID As String, aSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aUIUpdateManager,
                   Definitions.Enums.eCompetitorLevel.Driver,
        {"CarID", "LapTable.SessionID", "DriverID"},
        {aCarID, aSessionID.ToString, anId}, aDBInbox, aCarID, anId, aStatsSettingsContainer, "DriverID")
        myFirstName = aFirstName
        myLastName = aLastName
        myID = anId
        myColor = aColor
        myLineType = aLineType
        Me.IsActivated = True
    End Sub

    ''' <summary>
    ''' Same as the short constructor, but also takes categorisation and co-driver status. The
    ''' categorisation goes through the property, so an empty or marker value leaves it empty.
    ''' </summary>
    Public Sub New(aFirstName As String, aLastName As String, aColor As Color, anId As String, aLineType As BeldeVel.Core.NETStandard.Enums.eDashStyle, aUIUpdateManager As UIUpdateMessageManager,
                   aDBInbox As SelectResultInbox, aCarID As String, aSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer, aDriverCategorisation As String, isCoDriver As Boolean)
        MyBase.New(aUIUpdateManager,
                   Definitions.Enums.eCompetitorLevel.Driver,
        {"CarID", "LapTable.SessionID", "DriverID"},
        {aCarID, aSessionID.ToString, anId}, aDBInbox, aCarID, anId, aStatsSettingsContainer, "DriverID")
        myFirstName = aFirstName
        myLastName = aLastName
        myID = anId
        Me.DriverCategorisation = aDriverCategorisation
        myColor = aColor
        myLineType = aLineType
        Me.IsActivated = True
        Me.myIsCoDriver = isCoDriver

    End Sub

    ''' <summary>
    ''' Gives the last name, so lists and property grids show the driver by name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return LastName
    End Function

    ''' <summary>
    ''' Passes the lap to the base class for lap counting and best lap handling, then updates the
    ''' totals. The raw total always grows, while the corrected total grows only when not blocked.
    ''' For example, a 100 s lap with blocking on adds 100 to the raw total only, and the limit
    ''' times stay unchanged.
    ''' </summary>
    Public Overloads Sub HandleEndOfLap(aLapNumber As Integer, aLapTime As Double, aBlockCorrectedDrivingTimeupdate As Boolean, anAllowFirstLapAsBest As Boolean)
        MyBase.HandleEndOfLap(aLapTime, anAllowFirstLapAsBest)

        If Not aBlockCorrectedDrivingTimeupdate Then
            UpdateCorrectedDrivingTime(aLapTime)
        End If

        myRawDrivingTime += aLapTime
    End Sub

    ''' <summary>
    ''' Adds to the corrected total and immediately recomputes the remaining limit times.
    ''' HandleEndOfLap reaches it too.
    ''' </summary>
    Public Sub UpdateCorrectedDrivingTime(aTimeToAdd As Double)
        myCorrectedDrivingTime += aTimeToAdd
        RefreshTimeLimitCalculations()
    End Sub

    ''' <summary>
    ''' Replaces the corrected total with an externally computed figure. That figure excludes the
    ''' baseline, which is added back here: a baseline of 3600 and a new time of 1800 give 5400. The
    ''' raw total and rest time are not touched.
    ''' </summary>
    Public Sub RefreshDrivingTime(aNewTime As Double, aDrivingTimeInLast6Hours As Double)
        myCorrectedDrivingTime = aNewTime + myInitialDrivingTime
        myDrivingTimeInLast6Hours = aDrivingTimeInLast6Hours
        RefreshTimeLimitCalculations()
    End Sub

    Public Sub RefreshRestTime(aRestTime As Double)
        myDriverRestTime = aRestTime
    End Sub

    ''' <summary>
    ''' Derives the remaining time to each limit from the corrected total. For example, a maximum of
    ''' 14400 with a corrected total of 10000 gives 4400, and a total of 15000 gives -600, which is
    ''' clamped to 0. A limit with no value clears its result to Nothing.
    ''' </summary>
    Private Sub RefreshTimeLimitCalculations()
        If MaxDrivingTime.HasValue Then
            myTimeUntilMaxDrivingTime = MaxDrivingTime - myCorrectedDrivingTime

            If myTimeUntilMaxDrivingTime < 0 Then
                myTimeUntilMaxDrivingTime = 0
            End If

        Else
            myTimeUntilMaxDrivingTime = Nothing
        End If


        If MinDrivingTime.HasValue Then
            myTimeToReachMinDrivingTime = MinDrivingTime - myCorrectedDrivingTime

            If myTimeToReachMinDrivingTime < 0 Then
                myTimeToReachMinDrivingTime = 0
            End If

        Else
            myTimeToReachMinDrivingTime = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Records a best time for a non-track sector with lap number 1, an empty label and fresh extra
    ''' info. An index outside the list is silently ignored.
    ''' </summary>
    Public Sub HandleEndOfNonTrackSector(aSectorIndex As Integer, aSectorTime As Double, aCurrentLapID As Guid, aCurrentStintID As Guid, anAllowFirstLapAsBest As Boolean)
        If aSectorIndex >= 0 And aSectorIndex < myNonTrackSectorInfoList.Count Then
            myNonTrackSectorInfoList(aSectorIndex).BestTime.SetBestTime(aSectorTime, 1, "", aCurrentLapID, aCurrentStintID, anAllowFirstLapAsBest, New BestLapExtraInfo(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Nothing leaves the current speed trap entries in place. Otherwise the list is rebuilt from
    ''' each entry's Clone result, so later changes to the caller's objects do not go through the
    ''' caller's list.
    ''' </summary>
    Public Sub UpdateSpeedTrapList(aSpeedTrapList As List(Of SpeedTrapResultsInfo))
        If Not aSpeedTrapList Is Nothing Then
            mySpeedTrapList.Clear()

            For Each aSpeed In aSpeedTrapList
                mySpeedTrapList.Add(aSpeed.Clone)
            Next
        End If
    End Sub

    ''' <summary>
    ''' This and the following getters return fallbacks for an out-of-range index: Double.MaxValue
    ''' for times and speeds, lap 1, Guid.Empty or an empty name. Callers should treat these as "no
    ''' data".
    ''' </summary>
    Public Function GetBestSectorTime(aSectorIndex As Integer) As Double
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).BestTime.BestTime
        Else
            Return Double.MaxValue
        End If

    End Function

    Public Function GetBestSectorLapNumber(aSectorIndex As Integer) As Integer
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).BestTime.BestLapIn
        Else
            Return 1
        End If
    End Function

    Public Function GetBestSectorStintID(aSectorIndex As Integer) As Guid
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).BestTime.BestLapStintID
        Else
            Return Guid.Empty
        End If
    End Function


    Public Function GetBestNonTrackSectorTime(aSectorIndex As Integer) As Double
        If aSectorIndex >= 0 And aSectorIndex < myNonTrackSectorInfoList.Count Then
            Return myNonTrackSectorInfoList(aSectorIndex).BestTime.BestTime
        Else
            Return Double.MaxValue
        End If

    End Function

    Public Function GetBestNonTrackSectorLapNumber(aSectorIndex As Integer) As Integer
        If aSectorIndex >= 0 And aSectorIndex < myNonTrackSectorInfoList.Count Then
            Return myNonTrackSectorInfoList(aSectorIndex).BestTime.BestLapIn
        Else
            Return 1
        End If
    End Function

    Public Function GetBestNonTrackSectorStintID(aSectorIndex As Integer) As Guid
        If aSectorIndex >= 0 And aSectorIndex < myNonTrackSectorInfoList.Count Then
            Return myNonTrackSectorInfoList(aSectorIndex).BestTime.BestLapStintID
        Else
            Return Guid.Empty
        End If
    End Function

    Public Function GetSpeedSectorName(aSectorIndex As Integer) As String
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).TopSpeedSectorName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reads the regular sector list. A sector whose best time is still Double.MaxValue, meaning no
    ''' time has been recorded, reports Double.MaxValue rather than a stored speed.
    ''' </summary>
    Public Function GetBestSpeedSectorSpeed(aSectorIndex As Integer) As Double
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            If mySectorInfoList(aSectorIndex).BestTime.BestTime = Double.MaxValue Then
                Return Double.MaxValue
            Else
                Return mySectorInfoList(aSectorIndex).BestSpeed
            End If
        Else
            Return Double.MaxValue
        End If

    End Function

    Public Function GetBestSpeedTrapSpeed(aSpeedTrapIndex As Integer) As Double
        If aSpeedTrapIndex >= 0 And aSpeedTrapIndex < mySpeedTrapList.Count Then
            Return mySpeedTrapList(aSpeedTrapIndex).BestSpeed.BestTime
        Else
            Return Double.MaxValue
        End If

    End Function

    Public Function GetBestSpeedTrapLapNumber(aSectorIndex As Integer) As Integer
        If aSectorIndex >= 0 And aSectorIndex < mySpeedTrapList.Count Then
            Return mySpeedTrapList(aSectorIndex).BestSpeed.BestLapIn
        Else
            Return 1
        End If
    End Function

    Public Function GetBestSpeedTrapStintID(aSectorIndex As Integer) As Guid
        If aSectorIndex >= 0 And aSectorIndex < mySpeedTrapList.Count Then
            Return mySpeedTrapList(aSectorIndex).BestSpeed.BestLapStintID
        Else
            Return Guid.Empty
        End If
    End Function

    ''' <summary>
    ''' Re-binds the base calculation filter to a new session while keeping the column order used by
    ''' the constructors. The car slot takes nb as it stands.
    ''' </summary>
    Public Sub UpdateSessionID(aNewSessionID As String)
        Me.UpdateCalculationSessionID({"CarID", "LapTable.SessionID", "DriverID"}, {nb, aNewSessionID, myID})
    End Sub

    ''' <summary>
    ''' Full reset: runs the base reset, deactivates the driver, and puts both totals back to the
    ''' baseline. It also clears rest time, the derived and pit-strategy values, track limit counts
    ''' and all sector and speed trap lists. The final recalculation makes the limit times
    ''' consistent with the restored corrected total.
    ''' </summary>
    Public Overrides Sub ResetVariables()
        MyBase.ResetVariables()
        Me.IsActivated = False
        myLastLap = 0.0
        myTheoreticalBestLap = 0.0
        myCorrectedDrivingTime = myInitialDrivingTime
        myDrivingTimeInLast6Hours = 0
        myRawDrivingTime = myInitialDrivingTime
        Me.TimeUntilViolate4in6DrivingTime = Nothing
        Me.TimeToGetBackInCarForFourHourStint = Nothing
        Me.ElapsedTimeCanFinishRaceWithNoDriverChange = Nothing
        myDriverRestTime = Double.MaxValue
        Me.TrackLimitsCounter.Clear()
        ResetTrackVariables()
        RefreshTimeLimitCalculations()
    End Sub

    ''' <summary>
    ''' Lighter reset than ResetVariables. It keeps the activation flag, track limit counts and
    ''' sector and speed trap lists, but clears the best lap and rolling best lap along with the
    ''' time totals.
    ''' </summary>
    Public Sub ResetDriver()
        myLastLap = 0.0
        myTheoreticalBestLap = 0.0
        myCorrectedDrivingTime = myInitialDrivingTime
        myDrivingTimeInLast6Hours = 0
        myRawDrivingTime = myInitialDrivingTime
        Me.TimeUntilViolate4in6DrivingTime = Nothing
        Me.TimeToGetBackInCarForFourHourStint = Nothing
        Me.ElapsedTimeCanFinishRaceWithNoDriverChange = Nothing
        myDriverRestTime = Double.MaxValue
        myBestLap.Reset()
        myBestRollingLap.Reset(False)

        RefreshTimeLimitCalculations()
    End Sub

    ''' <summary>
    ''' Empties the top speed, non-track sector and speed trap lists after the base clears its own
    ''' track data. Index-based getters then return their fallbacks until the lists are refilled.
    ''' </summary>
    Public Overrides Sub ResetTrackVariables()
        MyBase.ResetTrackVariables()
        myTopSpeedSectorInfoList.Clear()
        myNonTrackSectorInfoList.Clear()
        mySpeedTrapList.Clear()
    End Sub



    ''' <summary>
    ''' Tries to record a new best for one sector. When the holder accepts it, the theoretical best
    ''' lap is rebuilt from all sector bests and Sector is returned. An out-of-range index or a time
    ''' that isn't accepted returns None.
    ''' </summary>
    Public Function HandleBestSector(aSectorTime As Double, aSectorIndex As Integer, aLapIn As Integer,
                                  aCurrentLapID As Guid, aCurrentStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As eBestType
        If aSectorIndex >= mySectorInfoList.Count OrElse aSectorIndex < 0 Then
            Return eBestType.None
        Else
            If mySectorInfoList(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, "", aCurrentLapID, aCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo,
                                                                   Nothing) Then
                SectorTimeInfo.UpdateBestTheoreticalLap(mySectorInfoList,
                                                        myTheoreticalBestLap)
                Return eBestType.Sector
            Else
                Return eBestType.None
            End If

        End If
    End Function

    ''' <summary>
    ''' Same flow as HandleBestSector, but for speed traps. The speed is stored through the
    ''' best-time holder, an accepted value also reports Sector, and there is no theoretical lap
    ''' update.
    ''' </summary>
    Public Function HandleBestSpeedTrap(aSpeed As Double, aSpeedTrapIndex As Integer, aLapIn As Integer,
                                       aCurrentLapID As Guid, aCurrentStintID As Guid, anAllowFirstLapAsBest As Boolean) As eBestType
        If aSpeedTrapIndex >= mySpeedTrapList.Count OrElse aSpeedTrapIndex < 0 Then
            Return eBestType.None
        Else
            If mySpeedTrapList(aSpeedTrapIndex).BestSpeed.SetBestTime(aSpeed, aLapIn, "", aCurrentLapID, aCurrentStintID, anAllowFirstLapAsBest, New BestLapExtraInfo(), Nothing) Then
                Return eBestType.Sector
            Else
                Return eBestType.None
            End If
        End If
    End Function

    ''' <summary>
    ''' Snapshots the current name, categorisation, lap count, both totals, six-hour time, limit
    ''' times, pit-strategy values and rest time into a message for the given car and control.
    ''' </summary>
    Public Function GetDriverUIUpdateMessage(carId As String, controlId As Guid) As DriverUIUpdateMessage
        Return New DriverUIUpdateMessage(carId, controlId, Me.LastName, Me.DriverCategorisation, Me.NumberOfLaps,
                                         Me.DrivingTime, Me.CorrectedDrivingTime, Me.DrivingTimeInLast6Hours,
                                         Me.TimeUntilMaxDrivingTime, Me.TimeToReachMinDrivingTime, Me.myTimeUntilViolate4in6DrivingTime,
                                         Me.TimeToGetBackInCarForFourHourStint,
                                         Me.ElapsedTimeCanFinishRaceWithNoDriverChange, Me.DriverRestTime)
    End Function

    ''' <summary>
    ''' Tries to store the categorisation first, then builds the message with the argument as
    ''' passed. An empty or marker value therefore appears in the message even though the stored
    ''' value stays unchanged.
    ''' </summary>
    Public Function GetDriverUIUpdateMessage(carId As String, aDriverCategorisation As String, controlId As Guid) As DriverUIUpdateMessage
        Me.DriverCategorisation = aDriverCategorisation
        Return New DriverUIUpdateMessage(carId, controlId, Me.LastName, aDriverCategorisation, Me.NumberOfLaps,
                                         Me.DrivingTime, Me.CorrectedDrivingTime, Me.DrivingTimeInLast6Hours,
                                         Me.TimeUntilMaxDrivingTime, Me.TimeToReachMinDrivingTime, Me.myTimeUntilViolate4in6DrivingTime,
                                         Me.TimeToGetBackInCarForFourHourStint,
                                         Me.ElapsedTimeCanFinishRaceWithNoDriverChange, Me.DriverRestTime)
    End Function

End Class

''' <summary>
''' Orders cars for projected standings. More estimated laps come first; on equal laps, the earlier
''' estimated finish time comes first; then the higher car number by its &gt; operator. Cars equal
''' on all three give 0.
''' </summary>
Public Class EstimatedTimeRemainingSorter
    Implements IComparer(Of CarDataItem)

    Public Function Compare(x As CarDataItem, y As CarDataItem) As Integer Implements IComparer(Of CarDataItem).Compare
        If x.EstimatedNumberOfLapsCompleted > y.EstimatedNumberOfLapsCompleted Then
            Return -1
        ElseIf x.EstimatedNumberOfLapsCompleted < y.EstimatedNumberOfLapsCompleted Then
            Return 1
        Else

            If x.EstimatedFinishTime > y.EstimatedFinishTime Then
                Return 1
            ElseIf x.EstimatedFinishTime < y.EstimatedFinishTime Then
                Return -1
            Else
                If x.CarNumber > y.CarNumber Then
                    Return -1
                ElseIf x.CarNumber < y.CarNumber Then
                    Return 1
                End If
            End If
        End If


        Return 0
    End Function
End Class

''' <summary>
''' Orders cars for actual race standings. More completed laps come first; on equal laps, the
''' smaller elapsed time comes first; then the higher car number. Cars equal on all three give 0.
''' </summary>
Public Class RaceSorter
    Implements IComparer(Of CarDataItem)

    Public Function Compare(x As CarDataItem, y As CarDataItem) As Integer Implements IComparer(Of CarDataItem).Compare
        If x.NumberOfLapsCompleted > y.NumberOfLapsCompleted Then
            Return -1
        ElseIf x.NumberOfLapsCompleted < y.NumberOfLapsCompleted Then
            Return 1
        Else

            If x.ElapsedTime > y.ElapsedTime Then
                Return 1
            ElseIf x.ElapsedTime < y.ElapsedTime Then
                Return -1
            Else
                If x.CarNumber > y.CarNumber Then
                    Return -1
                ElseIf x.CarNumber < y.CarNumber Then
                    Return 1
                End If
            End If
        End If


        Return 0
    End Function
End Class

''' <summary>
''' Pairs a function result with the car item that a competitor message changed, so callers get both
''' from one return value.
''' </summary>
Public Class HandleCompetitorMessageReturnItem
    Property FunctionReturn As Globals.FunctionReturn
    Property CarDataItemUpdated As CarDataItem

End Class
