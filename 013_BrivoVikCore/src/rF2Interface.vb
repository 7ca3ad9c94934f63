' Polls rF2SDK game data on a timer that reschedules itself, and turns each snapshot into timing
' messages queued on the ITandSMessageRecevier given to the constructor. StartInterface arms a
' one-shot timer. Each HandleTimerTick reads a snapshot and, when the track name or session id
' changes, announces the session and a fixed three-sector track. It then walks the vehicles,
' announcing unseen classes and cars and reporting pit changes and sector-line crossings. Per-car
' state is kept in rF2Car objects in _cars between ticks, and StopInterface clears the running
' flag so the next tick stops rescheduling.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.rF2
Imports GalveZa.Core.Definitions.Communication

Public Class rF2Interface
    Implements ICommunicationInterface

    ''' <summary>
    ''' Set to Connected by StartInterface and to Disconnected by StopInterface, and read by
    ''' ConnectionStatus.
    ''' </summary>
    Private _communicationInterfaceStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Disconnected

    Private _tandSMessageReceiver As ITandSMessageRecevier

    ''' <summary>
    ''' Together with _trackName, this identifies the session last announced. A change in either one
    ''' clears the car and class lists.
    ''' </summary>
    Private _currentSessionId As Integer
    Private _trackName As String

    ''' <summary>
    ''' These are the cars and classes already announced downstream. Looking them up each tick means
    ''' competitor, driver and class messages go out once per session.
    ''' </summary>
    Private _cars As New List(Of rF2Car)
    Private _categories As New List(Of rf2Category)

    Private rf2Sdk As New rF2SDK
    ''' <summary>
    ''' Created with no due time, so it does not fire until StartInterface calls Change. Each Change
    ''' passes a period of -1, so every tick is a single shot that reschedules itself and ticks
    ''' cannot overlap.
    ''' </summary>
    Private myTimer As New Threading.Timer(AddressOf HandleTimerTick)
    Private myIsRunning As Boolean = False
    Private myMessageParser As IMessageParser
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
    Private Shared myProtocolID As Guid = Guid.Parse("{23710912-26A5-4407-83D4-27BA25CF46BB}")

    ''' <summary>
    ''' Milliseconds from the end of one tick to the start of the next.
    ''' </summary>
    Private Const _timerInterval = 10
    ''' <summary>
    ''' Sector indices whose starting lap distance has already been logged. The set is never
    ''' cleared, so each index is logged once for the object's lifetime, across sessions.
    ''' </summary>
    Private _sectorInfoPrintOutDictionary As New HashSet(Of Integer)

    Public Sub New(aTandSMessageReceiver As ITandSMessageRecevier, aMessageParser As IMessageParser, anOptions As CommunicationInterfaceOptions)
        _tandSMessageReceiver = aTandSMessageReceiver
        myMessageParser = aMessageParser
    End Sub

    Private ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    ''' <summary>
    ''' Builds a new one-item list on each call from the current status.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(_communicationInterfaceStatus, "", "")}
        End Get
    End Property

    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    ''' <summary>
    ''' This only clears the flag. A tick already running finishes and does not reschedule, and a
    ''' tick that is still pending returns at its first check.
    ''' </summary>
    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        _communicationInterfaceStatus = eCommunicationInterfaceStatus.Disconnected
        myIsRunning = False
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, ""))
    End Sub

    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        ' A second call while running neither re-arms the timer nor raises the event. It only sets
        ' the status to Connected again.
        If myIsRunning Then
            _communicationInterfaceStatus = eCommunicationInterfaceStatus.Connected
            Return True
        End If

        myIsRunning = True

        myTimer.Change(_timerInterval, -1)
        _communicationInterfaceStatus = eCommunicationInterfaceStatus.Connected
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, ""))

        Return True
    End Function

    Private Sub HandleTimerTick()
        If Not myIsRunning Then Return
        Try
            ' A Nothing snapshot skips this tick but keeps polling.
            Dim scoringInfo = rf2Sdk.ReadGameData(True)
            If scoringInfo Is Nothing Then
                myTimer.Change(_timerInterval, -1)
                Return
            End If

            Dim trackName = rF2Helpers.GetStringFromBytes(scoringInfo.scoring.mScoringInfo.mTrackName)
            Dim sessionId = scoringInfo.scoring.mScoringInfo.mSession

            ' A new track or session forgets every known car and class, so the loop below
            ' announces them again for the new session. Example: session id 6 gives the label
            ' "Qualifying - <track>" but the session type Practice.
            If trackName <> _trackName OrElse sessionId <> _currentSessionId Then
                _cars.Clear()
                _categories.Clear()
                _trackName = trackName
                _currentSessionId = sessionId

                Dim sessionInfoMessage As New Messages.SessionInfoMessage(String.Format("{0} - {1}", GetSessionTypeString(_currentSessionId), _trackName),
                        String.Format("{0} - {1}", GetSessionTypeString(_currentSessionId), _trackName), GetSessionTypeEnum(_currentSessionId), myMessageParser, DateTime.Now)
                SendMessage(sessionInfoMessage)
                SendMessage(CreateDefault3SectorTrack(_trackName))

            End If

            ' The snapshot's current elapsed time stamps the heartbeat and pit messages. It is
            ' also the fallback time for sector crossings.
            Dim scoringUpdateTime = scoringInfo.scoring.mScoringInfo.mCurrentET


            SendMessage(New Messages.HeartbeatMessage(Enums.eTrackStatus.Green, -1, -1, scoringUpdateTime, scoringUpdateTime))

            ' Any exception in this loop, including an unknown sector index, drops the remaining
            ' vehicles for this tick. The catch below logs it and polling continues.
            For i = 0 To scoringInfo.scoring.mScoringInfo.mNumVehicles - 1
                Dim vehicle = scoringInfo.scoring.mVehicles(i)

                Dim carId = vehicle.mID.ToString()

                Dim categoryName = rF2Helpers.GetStringFromBytes(vehicle.mVehicleClass)
                Dim categoryEntry = _categories.FirstOrDefault(Function(x) x.Name = categoryName)


                If categoryEntry Is Nothing Then
                    categoryEntry = New rf2Category(categoryName)
                    _categories.Add(categoryEntry)

                    SendMessage(New Messages.ClassInformationMessage(categoryName, categoryName))
                End If

                ' Cars are keyed by mID as a string, and that same string also serves as the car
                ' number in rF2Car and CompetitorMessage.
                Dim carEntry = _cars.FirstOrDefault(Function(x) x.CarId = carId)
                If carEntry Is Nothing Then
                    carEntry = New rF2Car(carId, carId, rF2Helpers.GetStringFromBytes(vehicle.mDriverName), "%^&*&^%", rF2Helpers.GetStringFromBytes(vehicle.mVehicleName), categoryName)
                    _cars.Add(carEntry)

                    SendMessage(New Messages.CompetitorMessage(carEntry.CarId, carEntry.CarId, 0, 0, categoryName, carEntry.TeamName, carEntry.CarType))
                    SendMessage(New Messages.DriverMessage("", carEntry.DriverName, carEntry.CarId, True))
                End If

                ' The first sighting only records the sector, so a car's initial state produces no
                ' crossing or pit message. Because CarIsInPits starts False, a car first seen in
                ' the pits is reported as pitting in on the next tick.
                If Not carEntry.SectorInitialized Then
                    carEntry.CurrentSectorIndex = vehicle.mSector
                    carEntry.SectorInitialized = True
                Else
                    ' An mInPits value other than 0 or 1 leaves the pit state unchanged.
                    If carEntry.CarIsInPits AndAlso vehicle.mInPits = 0 Then
                        carEntry.CarIsInPits = False
                        SendMessage(New Messages.PitOutMessage(carEntry.CarId, scoringUpdateTime, Double.MaxValue, scoringUpdateTime))
                    ElseIf Not carEntry.CarIsInPits AndAlso vehicle.mInPits = 1 Then
                        carEntry.CarIsInPits = True
                        SendMessage(New Messages.PitInMessage(carEntry.CarId, scoringUpdateTime, scoringUpdateTime))
                    End If

                    ' A change of mSector means the car crossed a sector line. Entering index 1 is
                    ' treated as starting a new lap.
                    If carEntry.CurrentSectorIndex <> vehicle.mSector Then
                        carEntry.CurrentSectorIndex = vehicle.mSector
                        If Not _sectorInfoPrintOutDictionary.Contains(carEntry.CurrentSectorIndex) Then
                            'print out the current track position
                            logger.DebugExt("{4D5FAD33-5C4E-4CCC-9EB9-6F9FCE849546}", $"Sector {carEntry.CurrentSectorIndex} starts at {vehicle.mLapDist}")
                            _sectorInfoPrintOutDictionary.Add(carEntry.CurrentSectorIndex)
                        End If

                        ' The crossing time is the lap start for index 1, the lap start plus
                        ' mCurSector1 for index 2, and the lap start plus mCurSector2 for index 0.
                        ' When that split is not positive, it falls back to the snapshot time.
                        ' Example: entering index 2 with mLapStartET 120.0 and mCurSector1 41.5
                        ' gives 161.5.
                        Dim position = scoringUpdateTime
                        Select Case carEntry.CurrentSectorIndex
                            Case 0
                                If vehicle.mCurSector2 > 0 Then
                                    position = vehicle.mLapStartET + vehicle.mCurSector2 'instead of assuming, we should use the laptimes of the previous sectors. For now this is to find the track length
                                End If
                            Case 1
                                position = vehicle.mLapStartET
                            Case 2
                                If vehicle.mCurSector1 > 0 Then
                                    position = vehicle.mLapStartET + vehicle.mCurSector1 'instead of assuming, we should use the laptimes of the previous sectors. For now this is to find the track length
                                End If
                        End Select

                        ' The boolean argument is true only when index 1 is entered. That same
                        ' crossing also sends a basic crossing at mLapStartET and a lap-count
                        ' update from mTotalLaps.
                        SendMessage(New Messages.AdvSectorTimeLineCrossing(carEntry.CarId, GetTimelineCrossingFromNewSectorId(carEntry.CurrentSectorIndex), position, Double.MaxValue, carEntry.CurrentSectorIndex = 1, position, False))
                        If carEntry.CurrentSectorIndex = 1 Then
                            SendMessage(New Messages.BasicTimeCrossingMessage(carEntry.CarId, Double.MaxValue, vehicle.mLapStartET, carEntry.CarIsInPits, False))
                            SendMessage(New Messages.LaptimeResultsUpdateMessage(carEntry.CarId, vehicle.mTotalLaps, -1, -1, -1, -1))
                        End If
                    End If

                End If

            Next
        Catch ex As Exception
            ' Errors are logged at debug level only, and the reschedule below still runs.
            logger.Debug(ex, "{21012FAB-4F97-4C1B-97EB-3D6518BFD2CD}", "Error processing rFactor2 data")
        End Try

        ' The timer is re-armed only if StopInterface has not been called during this tick.
        If myIsRunning Then myTimer.Change(_timerInterval, -1)
    End Sub

    ''' <summary>
    ''' Maps the index a car just entered to the id of the line it crossed, matching
    ''' CreateDefault3SectorTrack. Entering 1 crosses line "3" (end of S3, start of S1), entering 2
    ''' crosses "1", and entering 0 crosses "2". Any other index throws, which ends the current
    ''' tick's vehicle loop.
    ''' </summary>
    Private Function GetTimelineCrossingFromNewSectorId(newSectorId As Integer) As String
        Select Case newSectorId
            Case 0
                Return "2"
            Case 1
                Return "3"
            Case 2
                Return "1"
            Case Else
                Throw New Exception($"Unknown sector ID {newSectorId}")
        End Select
    End Function

    ''' <summary>
    ''' Gives the text label for a session id: 0 test day, 1 to 4 free practice, 5 to 8 qualifying,
    ''' 9 warmup, and 10 or above race.
    ''' </summary>
    Private Function GetSessionTypeString(sessionId As Integer) As String
        Select Case sessionId
            Case 0
                Return "Testday"
            Case 1, 2, 3, 4
                Return "Free Practice"
            Case 5, 6, 7, 8
                Return "Qualifying"
            Case 9
                Return "Warmup"
            Case Else
                Return "Race"
        End Select
    End Function

    ''' <summary>
    ''' Coarser than GetSessionTypeString: every id below 10, qualifying and warmup included, maps
    ''' to Practice.
    ''' </summary>
    Private Function GetSessionTypeEnum(sessionId As Integer) As Enums.eSessionType
        If sessionId < 10 Then
            Return Enums.eSessionType.Practice
        Else
            Return Enums.eSessionType.Race
        End If

    End Function

    ''' <summary>
    ''' Builds three sectors of 1000 each, chained from line "3" to "1" to "2" and back to "3", so
    ''' the lines form a loop. S3 ends and S1 starts at line "3", the line reported when a car
    ''' enters index 1. The track length of 3000 and the count of 3 match these sectors.
    ''' </summary>
    Private Function CreateDefault3SectorTrack(trackName As String) As Messages.AdvTrackInformationMessage
        Dim s1 As New DataContainers.SectorInfo("S1", "3", "1", 1000, False, True)
        Dim s2 As New DataContainers.SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3 As New DataContainers.SectorInfo("S3", "2", "3", 1000, True, False)

        Dim sectors As New List(Of DataContainers.SectorInfo)
        sectors.Add(s1)
        sectors.Add(s2)
        sectors.Add(s3)

        Dim traps As New List(Of DataContainers.SectorInfo)

        Dim dependentSpeedTraps As New List(Of DataContainers.SectorInfo)
        Dim speedTrap As New DataContainers.SpeedTrapInfo("Speed1", 0)
        Dim speedTraps As New List(Of DataContainers.SpeedTrapInfo)
        speedTraps.Add(speedTrap)

        Dim message As New Messages.AdvTrackInformationMessage(sectors, traps, dependentSpeedTraps, speedTraps, New List(Of DataContainers.SectorInfo), trackName, 3000, 3, "3", False)

        Return message
    End Function

    ''' <summary>
    ''' Every outgoing message goes through the receiver's queue in the order it is sent.
    ''' </summary>
    Private Sub SendMessage(message As Messages.BaseTimingMessage)
        _tandSMessageReceiver.AddSingleMessageToQueue(message)
    End Sub


End Class

''' <summary>
''' Holds only a class name, used to announce each class once per session.
''' </summary>
Public Class rf2Category
    Public Sub New(name As String)
        Me.Name = name
    End Sub
    Public Property Name As String
End Class

''' <summary>
''' Holds a car's announced data plus state carried from tick to tick (SectorInitialized,
''' CurrentSectorIndex, CarIsInPits), which HandleTimerTick compares with each new snapshot.
''' </summary>
Public Class rF2Car
    Public Sub New(carId As String, carNumber As String, driverName As String, teamName As String, carType As String, carClass As String)
        Me.CarId = carId
        Me.CarNumber = carNumber
        Me.DriverName = driverName
        Me.TeamName = teamName
        Me.CarType = carType
        Me.CarClass = carClass
    End Sub

    Public Property CarId As String
    Public Property CarNumber As String
    Public Property DriverName As String
    Public Property TeamName As String
    Public Property CarType As String
    Public Property CarClass As String

    Public Property SectorInitialized As Boolean = False
    Public Property CurrentSectorIndex As Integer = 0

    Public Property CarIsInPits As Boolean = False
End Class
