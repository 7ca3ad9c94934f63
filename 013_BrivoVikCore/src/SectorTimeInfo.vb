' Keeps the timing state of one track sector for one car: its last time, its best time, green and
' yellow running averages used for extrapolation, and the elapsed time at which each lap crossed
' the sector. HandleEndOfSector is the entry point for each crossing. It feeds the sector time to
' the local averages and, when the track status allows, to three statistics managers (X best, X
' percent best and a moving average), whose results become UI update messages.
' InitializeBestXAverageManagers creates those managers and stores the UI message manager, so it
' must run before HandleEndOfSector or any method that reaches them. Sectors flagged as top-speed
' sectors also publish each average converted into a speed, and shared helpers work across a whole
' list of sectors.
Imports BeldeVel.Core.NETStandard.Extensions
Imports GalveZa.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

''' <summary>
''' One instance per sector. Clone copies only the constructor arguments, so a clone starts with no
''' times, no averages and no statistics managers.
''' </summary>
Public Class SectorTimeInfo

#Region "Member Variables"
    Private mySectorName As String
    ''' <summary>
    ''' BestTime.BestTime equal to Double.MaxValue is read throughout as "no best recorded yet".
    ''' </summary>
    Private myBestTime As BestLapItem = New BestLapItem
    ''' <summary>
    ''' Starts at Double.MaxValue until the first crossing, and is overwritten on every crossing
    ''' with no filtering.
    ''' </summary>
    Private myLastSectorTime As Double = Double.MaxValue
    ''' <summary>
    ''' Green running average used by GetAverage for extrapolation. The second and third arguments
    ''' sit in the positions that InitializeBestXAverageManagers fills with the window size and
    ''' best-laps count.
    ''' </summary>
    Private myMovingAverageGreen As MovingAverage = New MovingAverage("", 2, 2, "", "", "", New String() {}, New String() {}, Nothing, ComponentModel.ListSortDirection.Ascending)
    ''' <summary>
    ''' Yellow counterpart of the green average, built with 1 and 1 in the same positions. It is fed
    ''' only under yellow, double-yellow and slow-down statuses.
    ''' </summary>
    Private myMovingAverageYellow As MovingAverage = New MovingAverage("", 1, 1, "", "", "", New String() {}, New String() {}, Nothing, ComponentModel.ListSortDirection.Ascending)
    Private _SpeedUnits As eSpeedUnits = eSpeedUnits.Kph

    ''' <summary>
    ''' Highest power mode seen since the last ResetLatchedValues. Every raise of this value also
    ''' overwrites the unreset copy below.
    ''' </summary>
    Private myLatchedSectorPowerMode As Integer = 0
    ''' <summary>
    ''' Not cleared by ResetLatchedValues. It is still assigned only when a mode exceeds the
    ''' resettable value, so after a reset the next mode above zero replaces it even if that mode is
    ''' lower.
    ''' </summary>
    Private myUnresetedLatchedSectorPowerMode As Integer = 0

    Private mySectorDistance As Double
    Private isTopSpeedSector As Boolean
    Private myTopSpeedSectorName As String
    Private myTopSpeedSectorIndex As Integer

    Private myIsNonTrackSector As Boolean

    ''' <summary>
    ''' Switched to NonTrackSector in the constructor, and used as the value type on every non-speed
    ''' UI message this class sends.
    ''' </summary>
    Private mySectorType As XBestAverageUIUpdateMessage.ValueTypeEnum = XBestAverageUIUpdateMessage.ValueTypeEnum.Sector

    ''' <summary>
    ''' Indexed by lap number minus one. Gaps are padded with 0, so a 0 entry means that lap never
    ''' reached this sector.
    ''' </summary>
    Private myListOfElapsedTimeCrossings As New List(Of Double) ' Saves the elapsed time when the driver crosses this sector
    Private myCarID As String

    'X-Laps Averages
    Private myBestXItemsManager As XBestAverage
    Private myBestXPercentItemsManager As XPercentBestAverage
    Private myMovingLaptimeAverageManager As MovingAverage
    Private myUIUpdateManager As UIUpdateMessageManager
    Private myBlockBestOnInLap As Boolean
    Private myBlockBestOnOutLap As Boolean

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Field initializers, including myUseDefaultMapAverageForExtrapolation = False at the bottom
    ''' of the class, run before this body, so the argument assigned here is the value that sticks.
    ''' </summary>
    Public Sub New(ByVal aSectorName As String, ByVal aIsTopSpeed As Boolean, ByVal sectorLength As Double, ByVal aSpeedSectorName As String, ByVal aTopSpeedSectorIndex As Integer, ByVal anIsNonTrackSector As Boolean,
                   ByVal aBlockBestOnInLap As Boolean, ByVal aBlockBestOnOutLap As Boolean, ByVal aUseDefaultMapAverageForExtrapolation As Boolean)
        mySectorDistance = sectorLength
        mySectorName = aSectorName
        isTopSpeedSector = aIsTopSpeed
        myTopSpeedSectorName = aSpeedSectorName
        myTopSpeedSectorIndex = aTopSpeedSectorIndex
        myBlockBestOnInLap = aBlockBestOnInLap
        myBlockBestOnOutLap = aBlockBestOnOutLap

        myIsNonTrackSector = anIsNonTrackSector

        If (myIsNonTrackSector) Then
            mySectorType = XBestAverageUIUpdateMessage.ValueTypeEnum.NonTrackSector
        End If

        myUseDefaultMapAverageForExtrapolation = aUseDefaultMapAverageForExtrapolation

    End Sub
#End Region

#Region "Properties"

    Public Property BestTime As BestLapItem
        Get
            Return myBestTime
        End Get
        Set(value As BestLapItem)
            myBestTime = value
        End Set
    End Property

    Public Property SpeedUnits As eSpeedUnits
        Get
            Return _SpeedUnits
        End Get
        Set(value As eSpeedUnits)
            _SpeedUnits = value
        End Set
    End Property


    Public ReadOnly Property BlockBestOnInLap As Boolean
        Get
            Return myBlockBestOnInLap
        End Get
    End Property

    Public ReadOnly Property BlockBestOnOutLap As Boolean
        Get
            Return myBlockBestOnOutLap
        End Get
    End Property

    Public ReadOnly Property TopSpeedSector As Boolean
        Get
            Return isTopSpeedSector
        End Get
    End Property

    ''' <summary>
    ''' Converts the best time into a speed. Example: length 1000 and best 20 give 50 × 3.6 = 180 in
    ''' kph, or about 111.8 in mph. Returns Double.MaxValue when no usable best exists.
    ''' </summary>
    Public ReadOnly Property BestSpeed As Double
        Get
            Dim speed As Double

            ' Guards against a division by zero and against converting the MaxValue sentinel into
            ' a near-zero speed.
            If (BestTime.BestTime = Double.MaxValue Or BestTime.BestTime <= 0) Then
                speed = Double.MaxValue
            Else
                speed = (mySectorDistance / BestTime.BestTime) * 3.6 'Got the speed now convert it into kph
                If (SpeedUnits = eSpeedUnits.Mph) Then
                    speed = speed * 0.621371
                End If
            End If


            Return speed
        End Get
    End Property


    Public ReadOnly Property TopSpeedSectorName As String
        Get
            Return myTopSpeedSectorName
        End Get
    End Property
    Public ReadOnly Property TopSpeedSectorIndex As Integer
        Get
            Return myTopSpeedSectorIndex
        End Get
    End Property

    Public ReadOnly Property SectorLength As Double
        Get
            Return mySectorDistance
        End Get
    End Property

    Public ReadOnly Property SectorName As String
        Get
            Return mySectorName
        End Get
    End Property

    Public ReadOnly Property LastSectorTime As Double
        Get
            Return myLastSectorTime
        End Get
    End Property


#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Call order matters. The last time is always stored and the crossing is always recorded, but
    ''' the local averages and the statistics managers each have their own exclusion rules. Those
    ''' rules differ: in-laps and out-laps are kept out of the local averages only, while the
    ''' statistics managers got their own in-lap and out-lap blocking flags when they were created.
    ''' </summary>
    Public Sub HandleEndOfSector(aLapNumber As Integer, ByVal aSectorTime As Double, ByVal aTrackStatus As eTrackStatus, ByVal aShouldBlockForCalculations As Boolean,
                                 ByVal anIsInPits As Boolean, ByVal anIsOutLap As Boolean, ByVal anIsInLap As Boolean, ByVal aCurrentElapsedTime As Double,
                                 ByVal anAllowUIMessages As Boolean)
        UpdateLastSectorTime(aSectorTime)

        ' Don't update the average if blocking
        ' NOTE: For the time being I've prevented inLap and outLap sector times from being used in the calculation of laptime averages.
        If Not (anIsInPits Or anIsOutLap Or anIsInLap) And Not (aShouldBlockForCalculations) Then
            UpdateAverage(aLapNumber, aSectorTime, aTrackStatus)
        End If
        ' Recorded regardless of pits or blocking, so crossing lookups by lap always have data for
        ' laps the car completed.
        AddCrossingElapsedTime(aCurrentElapsedTime, aLapNumber)

        ' Don't update the calculation if we are in the pits, if we are blocking, or if the current track status isn't green, standing, or singleFileReset
        If (Not (aShouldBlockForCalculations) AndAlso Not (anIsInPits) AndAlso ((aTrackStatus = eTrackStatus.green) Or (aTrackStatus = eTrackStatus.singleFileReset) Or (aTrackStatus = eTrackStatus.nonTrackingGreen) Or (aTrackStatus = eTrackStatus.standing))) Then ' Only update this if we are not blocking averages for calculations

            ' Update BestX
            Dim currentAverage = myBestXItemsManager.UpdateXBestAverage(aLapNumber, aSectorTime)
            If (currentAverage.IsValid) Then

                If (anAllowUIMessages) Then
                    Me.HandleBestXAverageUpdateRequired("", currentAverage, myBestXItemsManager.WorstValue)
                End If


            End If


            ' Update X-Percent Best
            currentAverage = myBestXPercentItemsManager.UpdateXPercentBestLapsAverage(aLapNumber, aSectorTime, aLapNumber)
            ' Equivalent to requiring anAllowUIMessages. When UI messages are off, control falls
            ' into the Else branch, but the inner check stops anything from being sent there.
            If (currentAverage.IsValid) AndAlso Not (anAllowUIMessages = False) Then

                Me.HandleBestXPercentAverageUpdateRequired("", currentAverage, myBestXPercentItemsManager.NumberOfItemsInCalculation)

            Else
                ' While the percent manager has no usable result yet, a placeholder message is
                ' sent. It uses the shorter constructor form with -1 and carries no average.
                If (myBestXPercentItemsManager.WaitingForDatabase = True) Then
                    If (anAllowUIMessages) Then

                        myUIUpdateManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, Me.mySectorType, -1,
                                                                                                          Me.mySectorName, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, ""))

                    End If

                End If
            End If

            ' Moving Laptime Average
            currentAverage = myMovingLaptimeAverageManager.UpdateMovingLaptimeAverage(aLapNumber, aSectorTime)
            If (currentAverage.IsValid) Then

                If (anAllowUIMessages) Then
                    Me.HandleMovingAverageUpdateRequired("", currentAverage)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the value as given, including a zero or negative time.
    ''' </summary>
    Public Sub UpdateLastSectorTime(ByVal aSectorTime As Double)
        myLastSectorTime = aSectorTime

    End Sub

    ''' <summary>
    ''' Takes the track status as Integer so it can be compared against the enum cases. Single-file
    ''' reset and standing are absent here, so those laps never feed either running average, even
    ''' though GetAverage reads the green average for single-file reset.
    ''' </summary>
    Public Sub UpdateAverage(ByVal aLapNumber As Integer, ByVal latestSectorTime As Double, ByVal trackStatus As Integer)
        Select Case trackStatus
            Case eTrackStatus.green, eTrackStatus.nonTrackingGreen
                'Green Flag
                myMovingAverageGreen.UpdateMovingLaptimeAverage(aLapNumber, latestSectorTime)
                Exit Select
            Case eTrackStatus.yellow, eTrackStatus.doubleYellow, eTrackStatus.slowDownFromDoubleYellow ' yellow status
                'Yellow Flag
                myMovingAverageYellow.UpdateMovingLaptimeAverage(aLapNumber, latestSectorTime)
                Exit Select
            Case Else
                'Other then that don't update

        End Select
    End Sub

    ''' <summary>
    ''' Double.MaxValue here means "no default"; GetAverage then falls back to 20.
    ''' </summary>
    Public Sub UpdateDefaultAverage(ByVal aTime As Double)
        myDefaultGreenAverage = aTime
    End Sub

    Public Sub UpdateDefaultMapAverageForExtrapolation(ByVal use As Boolean)
        myUseDefaultMapAverageForExtrapolation = use
    End Sub

    ''' <summary>
    ''' Returns an expected sector time for the given status. Green-like statuses use the green
    ''' moving average, falling back to the default average and then to 20. Yellow uses the yellow
    ''' average, falling back to length / 27.7777. Double yellow and slow-down always return length
    ''' / 22.2222. Any other status returns -1, so callers must treat negative values as "no
    ''' estimate".
    ''' </summary>
    Public Function GetAverage(ByVal trackStatus As Integer) As Double
        Select Case trackStatus
            Case eTrackStatus.green, eTrackStatus.singleFileReset, eTrackStatus.nonTrackingGreen
                Dim reducedAverage As Double = myMovingAverageGreen.Average
                ' The default is used instead of the measured average when no valid average
                ' exists, or when the caller forced map defaults through the constructor or
                ' UpdateDefaultMapAverageForExtrapolation.
                If (reducedAverage = Double.MaxValue Or reducedAverage <= 0 Or myUseDefaultMapAverageForExtrapolation) Then ' Use the default on number zero which is invalid
                    If (myDefaultGreenAverage <> Double.MaxValue) Then
                        Return myDefaultGreenAverage
                    Else
                        Return 20 'We need it anyway so return something
                    End If
                End If
                Return reducedAverage

            Case eTrackStatus.yellow
                Dim reducedAverage As Double = myMovingAverageYellow.Average
                If (reducedAverage = Double.MaxValue Or reducedAverage <= 0 Or myUseDefaultMapAverageForExtrapolation) Then ' Use the default on number zero which is invalid
                    ' Example: a 500 length gives about 18.0 when no valid yellow average exists.
                    Return mySectorDistance / 27.7777 ' Nothing slower can drive apparently ;-)
                End If
                Return reducedAverage

            Case eTrackStatus.doubleYellow, eTrackStatus.slowDownFromDoubleYellow
                ' Never measured; always derived from length. Example: a 500 length gives about
                ' 22.5.
                Return mySectorDistance / 22.2222

            Case Else
                Return -1

        End Select
    End Function

    ''' <summary>
    ''' Expects lap numbers of 1 or more. Example: recording lap 3 on an empty list adds three zeros
    ''' and then writes index 2. Recording an earlier lap later overwrites in place without
    ''' shrinking the list.
    ''' </summary>
    Public Sub AddCrossingElapsedTime(ByVal anElapsedTime As Double, ByVal aLapNumber As Integer)
        While myListOfElapsedTimeCrossings.Count < aLapNumber
            myListOfElapsedTimeCrossings.Add(0)
        End While
        myListOfElapsedTimeCrossings.Item(aLapNumber - 1) = anElapsedTime

    End Sub

    ''' <summary>
    ''' Returns -1 for lap numbers below 1 or beyond the recorded range. It returns 0 for a padded
    ''' lap that never crossed.
    ''' </summary>
    Public Function GetCrossingElapsedTime(ByVal aLapNumber As Integer) As Double

        If (myListOfElapsedTimeCrossings.Count > aLapNumber - 1) And (aLapNumber >= 1) Then
            Return myListOfElapsedTimeCrossings.Item(aLapNumber - 1)
        End If
        Return -1

    End Function

    ''' <summary>
    ''' Returns the entry for the highest lap number written so far, not necessarily the most recent
    ''' call, or -1 when nothing is recorded.
    ''' </summary>
    Public Function GetLastCrossingElapsedTime() As Double
        If myListOfElapsedTimeCrossings.Count = 0 Then
            Return -1
        End If
        Return myListOfElapsedTimeCrossings.Item(myListOfElapsedTimeCrossings.Count - 1)
    End Function

    ''' <summary>
    ''' Carries over the constructor arguments only. Times, averages, crossings, the default green
    ''' average, latched power modes and the managers all start fresh, and
    ''' InitializeBestXAverageManagers must be called on the clone before statistics are used.
    ''' </summary>
    Public Function Clone() As SectorTimeInfo
        Return New SectorTimeInfo(mySectorName, isTopSpeedSector, mySectorDistance, myTopSpeedSectorName, myTopSpeedSectorIndex, myIsNonTrackSector, myBlockBestOnInLap, myBlockBestOnOutLap, myUseDefaultMapAverageForExtrapolation)
    End Function

#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Counts the top-speed sectors that come before the named sector in list order. Example: for
    ''' [A(top), B, C(top), D], C gives 1 and D gives 2. A top-speed sector does not count itself.
    ''' Returns -1 when the name is not found, and the first match wins if names repeat.
    ''' </summary>
    Public Shared Function GetTopSpeedIndex(ByVal aList As List(Of SectorTimeInfo), ByVal sectorName As String) As Integer
        Dim lastTopSpeedIndex As Integer
        For i = 0 To aList.Count - 1
            If aList.Item(i).SectorName = sectorName Then
                Return lastTopSpeedIndex
            End If
            If aList.Item(i).TopSpeedSector Then 'is stage end
                lastTopSpeedIndex += 1
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Plain count of sectors flagged as top-speed. An empty list gives 0.
    ''' </summary>
    Public Shared Function GetNumberOfTopSpeedSectors(ByVal aList As List(Of SectorTimeInfo)) As Integer
        Dim lastTopSpeedIndex As Integer
        For i = 0 To aList.Count - 1
            If aList.Item(i).TopSpeedSector Then 'is stage end
                lastTopSpeedIndex += 1
            End If
        Next
        Return lastTopSpeedIndex
    End Function


    ''' <summary>
    ''' Sums every sector's best time. Example: 30.1 + 28.4 + 31.0 = 89.5. Any sector without a best
    ''' makes the whole result Double.MaxValue, and an empty list yields 0.
    ''' </summary>
    Public Shared Sub UpdateBestTheoreticalLap(ByVal aSectorInfoList As List(Of SectorTimeInfo), ByRef aTheoreticalBest As Double)
        aTheoreticalBest = 0
        For Each si In aSectorInfoList
            If (si.BestTime.BestTime = Double.MaxValue) Then ' didn't record this best time, so return defined answer.
                aTheoreticalBest = Double.MaxValue
                Return
            End If
            aTheoreticalBest += si.BestTime.BestTime
        Next
    End Sub

#End Region

#Region "Initialize X Average Managers"
    ''' <summary>
    ''' Must run before HandleEndOfSector and the Update, Refresh, Reset and GetAllUIUpdateMessages
    ''' methods, which all dereference the managers created here. Every manager is filtered by car,
    ''' sector name and session so it only draws on this sector's rows. Calling it again creates new
    ''' managers and adds handlers to them; the old managers keep their handlers.
    ''' </summary>
    Public Sub InitializeBestXAverageManagers(ByVal aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aCarID As String, ByVal aCurrentSessionId As Guid, aDBInbox As SelectResultInbox, aUIUpdateManager As UIUpdateMessageManager)

        myCarID = aCarID
        myUIUpdateManager = aUIUpdateManager

        myBestXItemsManager = New XBestAverage("",
                                                   aStatsSettingsContainer.XBestLapsQuantity,
                                                   "LapNumber",
                                                   "SectorTime",
                                                   "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID",
                                                   {aCarID, mySectorName, aCurrentSessionId.ToString()},
                                                   {"CarID", "SectorName", "SessionID"},
                                                   aDBInbox, ComponentModel.ListSortDirection.Ascending, myBlockBestOnInLap, myBlockBestOnOutLap)
        ' Subscribing routes averages the manager raises on its own (for example after database
        ' results arrive) through the same message path that HandleEndOfSector uses.
        AddHandler myBestXItemsManager.AverageUpdateRequired, AddressOf HandleBestXAverageUpdateRequired

        myBestXPercentItemsManager = New XPercentBestAverage("",
                                                                  aStatsSettingsContainer.XPercentBestLapsPercentage,
                                                                  "LapNumber",
                                                                  "SectorTime",
                                                                  "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID",
                                                                  {aCarID, mySectorName, aCurrentSessionId.ToString()},
                                                                  {"CarID", "SectorName", "SessionID"},
                                                                  aDBInbox, ComponentModel.ListSortDirection.Ascending, myBlockBestOnInLap, myBlockBestOnOutLap)
        AddHandler myBestXPercentItemsManager.AverageUpdateRequired, AddressOf HandleBestXPercentAverageUpdateRequired

        ' Unlike the other two managers, this one receives no in-lap or out-lap blocking flags,
        ' and it takes both a window size and a best-laps count from the settings.
        myMovingLaptimeAverageManager = New MovingAverage("",
                                                             aStatsSettingsContainer.MovingLaptimeAverageWindowSize,
                                                             aStatsSettingsContainer.MovingLaptimeAverageXBestLaps,
                                                             "LapNumber",
                                                             "SectorTime",
                                                             "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID",
                                                             {myCarID.ToString(), mySectorName, aCurrentSessionId.ToString()},
                                                             {"CarID", "SectorName", "SessionID"},
                                                             aDBInbox, ComponentModel.ListSortDirection.Ascending)
        AddHandler myMovingLaptimeAverageManager.AverageUpdateRequired, AddressOf HandleMovingAverageUpdateRequired

    End Sub
#End Region

    ''' <summary>
    ''' Double.MaxValue marks "not set", and GetAverage checks for it before using the value.
    ''' </summary>
    Private myDefaultGreenAverage As Double = Double.MaxValue
    Private myUseDefaultMapAverageForExtrapolation As Boolean = False


#Region "Handle X Averages"
    ''' <summary>
    ''' Each handler builds the message list (one sector message, plus a speed message for top-speed
    ''' sectors) and puts every message on both queues of the UI update manager.
    ''' </summary>
    Private Sub HandleBestXAverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double, ByVal worstValue As Double)

        Dim uiMessages = Me.GetBestXMessages(componentName, newAverage, worstValue)

        For Each m In uiMessages
            myUIUpdateManager.EnqueueMessageToBothQueues(m)
        Next
    End Sub

    Private Sub HandleBestXPercentAverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double, ByVal numberOfItemsInAverage As Integer)

        Dim uiMessages = Me.GetBestXPercentMessages(componentName, newAverage, numberOfItemsInAverage)

        For Each m In uiMessages
            myUIUpdateManager.EnqueueMessageToBothQueues(m)
        Next

    End Sub

    Private Sub HandleMovingAverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double)

        Dim uiMessages = Me.GetMovingAverageMessages(componentName, newAverage)

        For Each m In uiMessages
            myUIUpdateManager.EnqueueMessageToBothQueues(m)
        Next

    End Sub

#End Region

#Region "Update X Averages"

    ''' <summary>
    ''' The validity flag on each message is false while the manager still waits for the database or
    ''' the average is Double.MaxValue. The display is told the value cannot be trusted yet rather
    ''' than the message being withheld.
    ''' </summary>
    Private Function GetBestXMessages(ByVal componentName As String, ByVal newAverage As Double, ByVal worstValue As Double) As List(Of BaseUIUpdateMessage)

        Dim uiMessages As New List(Of BaseUIUpdateMessage)
        uiMessages.Add(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, newAverage, myBestXItemsManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, mySectorType, -1, mySectorName, Not myBestXItemsManager.WaitingForDatabase And Not newAverage = Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.xbest, eCompetitorLevel.Car, "", worstValue))
        ' Top-speed sectors also report the average as a speed under the top-speed sector's name
        ' and value type.
        If (Me.isTopSpeedSector AndAlso newAverage.IsValid) Then

            ' Example: length 800, average 16 and worst 20 give 180 and 144 in kph. The slowest
            ' time becomes the lowest speed.
            Dim averageSpeed As Double = (mySectorDistance / newAverage) * 3.6
            Dim worstValueSpeed As Double = (mySectorDistance / worstValue) * 3.6
            If SpeedUnits = eSpeedUnits.Mph Then ' Convert to MPH
                averageSpeed *= 0.621371
                worstValueSpeed *= 0.621371
            End If
            uiMessages.Add(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, averageSpeed, myBestXItemsManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.TopSpeed, -1, myTopSpeedSectorName, Not myBestXItemsManager.WaitingForDatabase And Not averageSpeed = Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.xbest, eCompetitorLevel.Car, "", worstValueSpeed))

        End If

        Return uiMessages

    End Function


    ''' <summary>
    ''' Same shape as GetBestXMessages, but the worst value is read from the percent manager itself
    ''' rather than passed in. The numberOfItemsInAverage argument is not used; the count also comes
    ''' from the manager.
    ''' </summary>
    Private Function GetBestXPercentMessages(ByVal componentName As String, ByVal newAverage As Double, ByVal numberOfItemsInAverage As Integer) As List(Of BaseUIUpdateMessage)

        Dim uiMessages As New List(Of BaseUIUpdateMessage)
        uiMessages.Add(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, newAverage, myBestXPercentItemsManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, mySectorType, -1, mySectorName, Not myBestXPercentItemsManager.WaitingForDatabase And Not newAverage = Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", myBestXPercentItemsManager.WorstValue))
        If (Me.isTopSpeedSector AndAlso newAverage.IsValid) Then
            Dim averageSpeed As Double = (mySectorDistance / newAverage) * 3.6
            Dim worstValueSpeed As Double = (mySectorDistance / myBestXPercentItemsManager.WorstValue) * 3.6
            If SpeedUnits = eSpeedUnits.Mph Then ' Convert to MPH
                averageSpeed *= 0.621371
                worstValueSpeed *= 0.621371
            End If
            uiMessages.Add(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, averageSpeed, myBestXPercentItemsManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.TopSpeed, -1, myTopSpeedSectorName, Not myBestXPercentItemsManager.WaitingForDatabase And Not averageSpeed = Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", worstValueSpeed))
        End If
        Return uiMessages

    End Function


    ''' <summary>
    ''' Item count is fixed at 1 on both messages here, rather than taken from the manager as the
    ''' other two builders do.
    ''' </summary>
    Private Function GetMovingAverageMessages(ByVal componentName As String, ByVal newAverage As Double) As List(Of BaseUIUpdateMessage)

        Dim uiMessages As New List(Of BaseUIUpdateMessage)
        uiMessages.Add(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, newAverage, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, mySectorType, -1, mySectorName, Not myMovingLaptimeAverageManager.WaitingForDatabase And Not newAverage = Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.movingAverage, eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        If (Me.isTopSpeedSector AndAlso newAverage.IsValid) Then
            Dim averageSpeed As Double = (mySectorDistance / newAverage) * 3.6
            Dim worstValueSpeed As Double = (mySectorDistance / myMovingLaptimeAverageManager.WorstValue) * 3.6
            If SpeedUnits = eSpeedUnits.Mph Then ' Convert to MPH
                averageSpeed *= 0.621371
                worstValueSpeed *= 0.621371
            End If
            uiMessages.Add(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, averageSpeed, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.TopSpeed, -1, myTopSpeedSectorName, Not myMovingLaptimeAverageManager.WaitingForDatabase And Not averageSpeed = Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.movingAverage, eCompetitorLevel.Car, "", worstValueSpeed))
        End If
        Return uiMessages

    End Function

    ''' <summary>
    ''' The message is sent only while the manager is still waiting. Its validity flag is forced to
    ''' False, so the UI shows the pending state right after the quantity change. The passed message
    ''' manager is used, and the message is tagged with the stored car ID.
    ''' </summary>
    Public Sub UpdateNumberOfLapsInBestX(ByVal aNewNumber As Integer, ByVal aCarID As String, aUIUpdateMessageManager As UIUpdateMessageManager)
        myBestXItemsManager.UpdateNumberOfBestLapsToKeep(aNewNumber)
        If (myBestXItemsManager.WaitingForDatabase) Then  ' Still waiting for enough items to calculate
            aUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myBestXItemsManager.Average, myBestXItemsManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, mySectorType, -1, mySectorName, False, XBestAverageUIUpdateMessage.CalculationTypeEnum.xbest, eCompetitorLevel.Car, "", myBestXItemsManager.WorstValue))
        End If

    End Sub


    ''' <summary>
    ''' Same pattern as UpdateNumberOfLapsInBestX, but it uses the stored UI message manager. It
    ''' also passes the completed-lap count so the manager can size the percentage.
    ''' </summary>
    Public Sub UpdatePercentageForXPercentBestLaps(ByVal aNewPercentage As Integer, ByVal aTotalNumberOfLapsCompleted As Integer)
        myBestXPercentItemsManager.UpdatePercentageForXPercentBestLaps(aNewPercentage, aTotalNumberOfLapsCompleted)
        If (myBestXPercentItemsManager.WaitingForDatabase) Then  ' Still waiting for enough items to calculate
            myUIUpdateManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myBestXPercentItemsManager.Average, myBestXPercentItemsManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, mySectorType, -1, mySectorName, False, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", myBestXPercentItemsManager.WorstValue))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the moving average, with item count fixed at 1.
    ''' </summary>
    Public Sub UpdateMovingLaptimeAverageQuantities(ByVal newTotalWindowSize As Integer, ByVal newBestWindowSize As Integer)
        myMovingLaptimeAverageManager.UpdateMovingLaptimeAverageQuantities(newTotalWindowSize, newBestWindowSize)
        If (myMovingLaptimeAverageManager.WaitingForDatabase) Then  ' Still waiting for enough items to calculate
            myUIUpdateManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myMovingLaptimeAverageManager.Average, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, mySectorType, -1, mySectorName, False, XBestAverageUIUpdateMessage.CalculationTypeEnum.movingAverage, eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        End If
    End Sub
    ''' <summary>
    ''' Builds a snapshot of every current valid average, for example to fill a freshly opened view.
    ''' Averages that are not valid yet produce no messages at all.
    ''' </summary>
    Public Function GetAllUIUpdateMessages() As List(Of BaseUIUpdateMessage)

        Dim uiMessages As New List(Of BaseUIUpdateMessage)
        Dim newAverage As Double
        Dim tNumber As Integer
        newAverage = myBestXItemsManager.Average
        tNumber = myBestXItemsManager.NumberOfItemsInCalculation
        If (newAverage.IsValid) Then
            uiMessages.AddRange(GetBestXMessages("", newAverage, myBestXItemsManager.WorstValue))
        End If
        newAverage = myBestXPercentItemsManager.Average
        If (newAverage.IsValid) Then
            uiMessages.AddRange(GetBestXPercentMessages("", newAverage, myBestXPercentItemsManager.NumberOfItemsInCalculation))
        End If
        newAverage = myMovingLaptimeAverageManager.Average
        If (newAverage.IsValid) Then
            uiMessages.AddRange(GetMovingAverageMessages("", newAverage))
        End If

        Return uiMessages

    End Function
#End Region

#Region "Session Management"
    ''' <summary>
    ''' Re-points all three managers to the new session while keeping the same car and sector
    ''' filters. The column names must stay in the same order as the values.
    ''' </summary>
    Public Sub UpdateSessionIDForBestX(ByVal aSessionID As String)

        myBestXItemsManager.UpdateSubjectIDAndColumn({myCarID.ToString(), mySectorName, aSessionID}, {"CarID", "SectorName", "SessionID"})
        myBestXPercentItemsManager.UpdateSubjectIDAndColumn({myCarID.ToString(), mySectorName, aSessionID}, {"CarID", "SectorName", "SessionID"})
        myMovingLaptimeAverageManager.UpdateSubjectIDAndColumn({myCarID.ToString(), mySectorName, aSessionID}, {"CarID", "SectorName", "SessionID"})

    End Sub


    Public Sub RefreshBestXCalculations(ByVal aNumberOfLapsCompleted As Integer)
        myBestXItemsManager.RefreshCalculation()
        myBestXPercentItemsManager.RefreshCalculation(aNumberOfLapsCompleted)
        myMovingLaptimeAverageManager.RefreshCalculation()
    End Sub

    ''' <summary>
    ''' Clears the moving-average manager along with the percent manager. Only the percent manager
    ''' is refreshed afterwards.
    ''' </summary>
    Public Sub ResetBestXPercentCalculation(ByVal aNumberOfLapsCompleted As Integer)
        myBestXPercentItemsManager.Reset()
        myBestXPercentItemsManager.RefreshCalculation(aNumberOfLapsCompleted)
        myMovingLaptimeAverageManager.Reset()
    End Sub

    Public Sub ClearXPercentBestHoldingList()
        myBestXPercentItemsManager.ClearHoldingList()
    End Sub

    ''' <summary>
    ''' Keeps the maximum power mode seen. Lower or equal modes are ignored, so both latched values
    ''' can only rise between resets.
    ''' </summary>
    Public Sub HandleKilowattMessage(ByVal message As GalveZa.Core.Definitions.Communication.Messages.KilowattMessage)
        If message.PowerMode > myLatchedSectorPowerMode Then
            myLatchedSectorPowerMode = message.PowerMode
            myUnresetedLatchedSectorPowerMode = message.PowerMode
        End If
    End Sub

    ''' <summary>
    ''' Only the resettable value is cleared. GetBestLapExtraInfoNTS keeps reporting the other until
    ''' a higher mode arrives.
    ''' </summary>
    Public Sub ResetLatchedValues()
        myLatchedSectorPowerMode = 0
    End Sub

    ''' <summary>
    ''' Reports the power mode latched since the last reset.
    ''' </summary>
    Public Function GetBestLapExtraInfo() As BestLapExtraInfo
        Return New BestLapExtraInfo(myLatchedSectorPowerMode)
    End Function
    ''' <summary>
    ''' Reports the copy that ResetLatchedValues does not clear.
    ''' </summary>
    Public Function GetBestLapExtraInfoNTS() As BestLapExtraInfo
        Return New BestLapExtraInfo(myUnresetedLatchedSectorPowerMode)
    End Function
#End Region

    ''' <summary>
    ''' Returns the sector name, which is also the key GetTopSpeedIndex matches on.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mySectorName
    End Function

End Class
