' Computes tow analysis from timing data. It follows each car's sector, lap and best-lap messages,
' measures how long after the previous crossing of the same timed loop each car crossed, and
' publishes gap, best-rolling-lap and raw crossing messages. Bulk refreshes buffer the timed
' messages, sort them by elapsed time and replay them, while single messages are dispatched at
' once through the two-argument ReceiveUIUpdateMessage. Every timed message is kept in _allLoops,
' so Recalculate can reset all car state and replay the whole history whenever tow options or a
' bulk load change the inputs. Per-loop last crossing times are shared by all cars, which is what
' turns a crossing into a gap to the car ahead.
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers

Public Class TowAnalysisUIUpdateControl
    Implements IUIUpdateControl

    ''' <summary>
    ''' Multiplier on a sector's expected time above which a crossing counts as slow; it stays 0
    ''' until a TowCalcOptionsUIUpdateMessage arrives, so before then any positive sector time is
    ''' slow.
    ''' </summary>
    Private _slowSectorThreshold As Double
    ''' <summary>
    ''' Gap value and extra sector count taken from the options message and passed unchanged to
    ''' TowCarItem.ProcessSectionCrossing.
    ''' </summary>
    Private _noTowGap As Double
    Private _additionalSectors As Integer

#Region "IUIUpdateControl"

    Private _RunsInUIThread As Boolean = False
    Private myControlID As Guid = Guid.NewGuid()

    Private _UseBulkInitialization As Boolean = True
    Private _RequiresPaint As Boolean = False

    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' Gap messages from SendMesssage, kept so GetInitializationMessages can replay them to a newly
    ''' attached control.
    ''' </summary>
    Private myListOfGeneratedMessages As New List(Of IUIUpdateMessage)
    ''' <summary>
    ''' Latest per-car best messages; SendAllCarsBestMessages clears and refills this list, so it
    ''' holds only the most recent set.
    ''' </summary>
    Private myListOfBestGeneratedMessages As New List(Of IUIUpdateMessage)
    ''' <summary>
    ''' Non-slow crossing messages, also replayed at initialization.
    ''' </summary>
    Private myListOfRawCrossings As New List(Of IUIUpdateMessage)
    ''' <summary>
    ''' Every outgoing message, including TowResetUIUpdateMessage, which the initialization lists
    ''' never contain.
    ''' </summary>
    Private myListOfMessages As New List(Of IUIUpdateMessage)

    Public ReadOnly Property ControlID() As System.Guid Implements IUIUpdateControl.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return _UseBulkInitialization
        End Get
    End Property

    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return _RequiresPaint
        End Get
    End Property

    Public Sub PaintControl(ByVal aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, ByVal aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
    End Sub

    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return _RunsInUIThread
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list in a fixed order: gap messages, then best messages, then raw crossings.
    ''' The target ID is not used, so every caller gets the same content.
    ''' </summary>
    Public Function GetInitializationMessages(ByVal aTargetControlID As System.Guid) As System.Collections.Generic.List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

        Dim myFinalList As New List(Of IUIUpdateMessage)

        myFinalList.AddRange(myListOfGeneratedMessages)
        myFinalList.AddRange(myListOfBestGeneratedMessages)
        myFinalList.AddRange(myListOfRawCrossings)

        Return myFinalList

    End Function

    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        ' Returns the same list instance that SendMesssage, SendBestMessage, Recalculate and
        ' sector handling append to, not a copy.
        Return myListOfMessages
    End Function

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        ' Asks for the tow control options, tagged with this control's ID.
        Return {New DatabaseRequest(eDatabaseRequestType.TowControlOptions, Nothing, Me.ControlID)}
    End Function

    Public Function GetDatabaseMessages() As System.Collections.Generic.List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the new thresholds and then replays all stored timing, so earlier crossings are
    ''' judged again under the new values.
    ''' </summary>
    Private Sub HandleTowCalcOptionsUIUpdateMessage(message As TowCalcOptionsUIUpdateMessage)

        _slowSectorThreshold = message.SlowSectorThreshold
        _noTowGap = message.NoTowGap
        _additionalSectors = message.AdditionalSectors

        Recalculate()

    End Sub

    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage

        ' Bulk refreshes are unpacked here so timed messages can be reordered before handling; any
        ' other message goes straight to the dispatcher with storing enabled.
        If TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then

            Dim myBulkRefresh = CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage)
            Dim bIsHistoricalBulkInitializationMessage As Boolean = (myBulkRefresh.BulkMessageSource = eBulkMessageSource.BulkMessageFromHistoricalInitialization)

            For Each myMessage In myBulkRefresh.ListOfUIUpdateMessages
                ' Sector, lap and best-lap messages from a historical initialization bulk are
                ' dropped entirely; from other bulk sources they are buffered for sorted replay.
                If TypeOf myMessage Is SectorUIUpdateMessage OrElse TypeOf myMessage Is LapUIUpdateMessage OrElse TypeOf myMessage Is BestLapUIUpdateMessage Then
                    If Not bIsHistoricalBulkInitializationMessage Then
                        _tempListofUIUpdateMessages.Add(myMessage)
                    End If
                Else
                    ReceiveUIUpdateMessage(myMessage, True)
                End If
            Next

            ' The buffered messages are replayed in elapsed-time order and stored in _allLoops,
            ' then Recalculate resets everything and replays the full stored history, so earlier
            ' and new messages are handled in one consistent order.
            If Not bIsHistoricalBulkInitializationMessage Then
                'Sort list by the bulk display time
                _tempListofUIUpdateMessages = _tempListofUIUpdateMessages.OrderBy(Function(x) GetMessageElapsedTime(x)).ToList

                'Process Tow Analysis timed message
                For Each myTempMessage In _tempListofUIUpdateMessages
                    ReceiveUIUpdateMessage(myTempMessage, True)
                Next

                _tempListofUIUpdateMessages.Clear()

                'Tow Recalculate
                Recalculate()

            End If

        Else
            ReceiveUIUpdateMessage(anUpdateMessage, True)

        End If

    End Sub

    ''' <summary>
    ''' Gives the sort key for replay. For equal times the small offsets put sector before lap
    ''' before best lap: with exit time 100.0, the sector sorts at 100.0, the lap at 100.0001 and
    ''' the best lap at 100.0002. Any other message type sorts last.
    ''' </summary>
    Private Function GetMessageElapsedTime(ByVal aMessage As IUIUpdateMessage)
        If TypeOf aMessage Is SectorUIUpdateMessage Then
            Return CType(aMessage, SectorUIUpdateMessage).SectorExitTime

        ElseIf TypeOf aMessage Is LapUIUpdateMessage Then
            'The add is so it will be process after the SectorUIUpdateMessage - otherwise the crossing time will be older.
            Return CType(aMessage, LapUIUpdateMessage).ElapsedTime + 0.0001

        ElseIf TypeOf aMessage Is BestLapUIUpdateMessage Then
            'The add is so it will be process after LapUIUpdateMessage
            Return CType(aMessage, BestLapUIUpdateMessage).TimeElapsed + 0.0002

        Else
            Return Double.MaxValue
        End If

    End Function

    ''' <summary>
    ''' Clearing the shared crossing times and each car's tow items first is required: the replay
    ''' passes storeMessage False and rebuilds that state from scratch, so leftover values would
    ''' distort the gaps.
    ''' </summary>
    Private Sub Recalculate()

        _loopPreviousCrossingTime.Clear()

        myListOfGeneratedMessages.Clear()
        myListOfBestGeneratedMessages.Clear()
        myListOfRawCrossings.Clear()

        'Tow Reset
        myListOfMessages.Add(New TowResetUIUpdateMessage())
        For Each myItem In _list
            myItem.ResetTowItems()
        Next

        ' OrderBy on a ToList snapshot is needed because the stored history must be replayed in
        ' time order. Passing False keeps the handlers from appending the replayed messages to
        ' _allLoops again.
        For Each myMessage In _allLoops.OrderBy(Function(x) GetMessageElapsedTime(x)).ToList
            ReceiveUIUpdateMessage(myMessage, False)
        Next

    End Sub


    ''' <summary>
    ''' Routes one message by its runtime type. Loop crossing messages are deliberately ignored, and
    ''' a reset clears all car, track and stored-message state, but it keeps the tow options and the
    ''' outgoing broadcast list.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(ByVal updateMessage As IUIUpdateMessage, ByVal storeMessage As Boolean)

        If TypeOf updateMessage Is LoopCrossingUIUpdateMessage Then
        ElseIf TypeOf updateMessage Is TrackContourUIUpdateMessage2 Then
            HandleTrackContourUIUpdateMessage2(CType(updateMessage, TrackContourUIUpdateMessage2))
        ElseIf TypeOf updateMessage Is TrackUIUpdateMessage Then
            HandleTrackUIUpdateMessage(CType(updateMessage, TrackUIUpdateMessage))
        ElseIf TypeOf updateMessage Is LapUIUpdateMessage Then
            HandleLapUIUpdateMessage(CType(updateMessage, LapUIUpdateMessage), storeMessage)
        ElseIf TypeOf updateMessage Is SectorUIUpdateMessage Then
            HandleSectorUIUpdateMessage(CType(updateMessage, SectorUIUpdateMessage), storeMessage)
        ElseIf TypeOf updateMessage Is BestLapUIUpdateMessage Then
            'BestLAp message recevied
            HandleBestLapUIUpdateMessage(CType(updateMessage, BestLapUIUpdateMessage), storeMessage)
        ElseIf TypeOf updateMessage Is TowCalcOptionsUIUpdateMessage Then
            HandleTowCalcOptionsUIUpdateMessage(CType(updateMessage, TowCalcOptionsUIUpdateMessage))
        ElseIf TypeOf updateMessage Is ResetUIUpdateMessage Then
            _list.Clear()
            _onTrackLoops.Clear()
            _loopPreviousCrossingTime.Clear()
            myListOfGeneratedMessages.Clear()
            myListOfRawCrossings.Clear()
            myListOfBestGeneratedMessages.Clear()
            _tempListofUIUpdateMessages.Clear()
            _allLoops.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Creates the car entry on first sight. Only best types ordered at or above BestRollingLap in
    ''' the enum produce a LapGap message for the lap the best was set in.
    ''' </summary>
    Private Sub HandleBestLapUIUpdateMessage(ByVal bestLapMessage As BestLapUIUpdateMessage, ByVal storeMessage As Boolean)

        If storeMessage Then
            _allLoops.Add(bestLapMessage)
        End If

        Dim myCarItem = _list.FirstOrDefault(Function(x) x.CarNumber = bestLapMessage.CarID)
        If myCarItem Is Nothing Then
            myCarItem = New TowCarItem(bestLapMessage.CarID)
            _list.Add(myCarItem)
        End If

        If bestLapMessage.BestType >= eBestType.BestRollingLap Then
            Me.SendMesssage(New TowLapGapUIUpdateMessage(bestLapMessage.CarID, Nothing, Nothing, bestLapMessage.BestLapIn, myCarItem.GetMinimumGapByLap(bestLapMessage.BestLapIn), eTowLapGapType.LapGap))
        End If

    End Sub

    ''' <summary>
    ''' An in-lap counts as a pit crossing for the car before the pit gap for this lap number is
    ''' computed and sent.
    ''' </summary>
    Private Sub HandleLapUIUpdateMessage(ByVal lapMessage As LapUIUpdateMessage, ByVal storeMessage As Boolean)

        If storeMessage Then
            _allLoops.Add(lapMessage)
        End If

        Dim myCarItem = _list.FirstOrDefault(Function(x) x.CarNumber = lapMessage.ItemID)
        If myCarItem Is Nothing Then
            myCarItem = New TowCarItem(lapMessage.ItemID)
            _list.Add(myCarItem)
        End If

        If lapMessage.IsInLap Then
            myCarItem.HandlePitCrossing()
        End If

        'Send get min laptime - this can be moved to Race Control
        Me.SendMesssage(New TowLapGapUIUpdateMessage(lapMessage.ItemID, Nothing, Nothing, lapMessage.LapNumber, myCarItem.GetMinimumGapEOL(lapMessage.LapNumber), eTowLapGapType.PitGap))

    End Sub

    ''' <summary>
    ''' One entry per start line and end line pair of each sector, all sharing the sector's name and
    ''' expected time. A sector with two start lines and two end lines adds four entries, and the
    ''' lookup by name uses only the first.
    ''' </summary>
    Private _loopsToTakeLapTime As New List(Of OnTrackLoopInformation)
    ''' <summary>
    ''' Rebuilt from scratch on every contour message; a message with no definition leaves the list
    ''' empty, and then no sector crossing is analysed.
    ''' </summary>
    Private Sub HandleTrackContourUIUpdateMessage2(ByVal trackContourUIUpdateMessage2 As TrackContourUIUpdateMessage2)
        _loopsToTakeLapTime.Clear()
        If trackContourUIUpdateMessage2.Definition IsNot Nothing Then
            For Each mySector In trackContourUIUpdateMessage2.Definition.Sectors
                For Each myStartLine In mySector.GetStartTimeLines
                    For Each myEndLine In mySector.GetEndTimeLines

                        Dim myExpectedSectorTime = mySector.GetExpectedSectorTime("TowAnalysisScoreboardThreshold")
                        _loopsToTakeLapTime.Add(New OnTrackLoopInformation(myStartLine, mySector.Name, myExpectedSectorTime))
                    Next
                Next
            Next
        End If

    End Sub

    Private Sub HandleTrackUIUpdateMessage(ByVal aMessage As TrackUIUpdateMessage)
        ' Sector names listed here are treated as on-track; a crossing at any other sector is
        ' handled as a pit crossing.
        _onTrackLoops = aMessage.TrackDefinition.ListOfOnTrackSectors.Select(Function(x) x.SectorName).ToList
        _trackLength = aMessage.TrackDefinition.TrackLength
    End Sub

    Private Sub HandleSectorUIUpdateMessage(ByVal sectorMessage As SectorUIUpdateMessage, ByVal storeMessage As Boolean)

        If storeMessage Then
            _allLoops.Add(sectorMessage)
        End If

        Dim myCarItem = _list.FirstOrDefault(Function(x) x.CarNumber = sectorMessage.ItemID)
        If myCarItem Is Nothing Then
            myCarItem = New TowCarItem(sectorMessage.ItemID)
            _list.Add(myCarItem)
        End If

        ' Off-track sectors end processing after marking the pit crossing, so they never touch the
        ' shared crossing times.
        If Not _onTrackLoops.Contains(sectorMessage.SectorName) Then
            myCarItem.HandlePitCrossing()
            Return
        End If

        Dim myLoopInformation = _loopsToTakeLapTime.FirstOrDefault(Function(x) x.Name = sectorMessage.SectorName)
        ' Sectors without contour information are ignored beyond creating the car entry.
        If myLoopInformation IsNot Nothing Then

            Dim AddTimeLineCrossing As Boolean = False
            ' A crossing is slow when its time is missing (-1 or Double.MaxValue) or too long.
            ' With an expected time of 30 and a threshold of 1.5, anything above 45 is slow, so 50
            ' is slow and 40 is not.
            If sectorMessage.SectorTime = -1 OrElse sectorMessage.SectorTime = Double.MaxValue OrElse sectorMessage.SectorTime > (myLoopInformation.ExpectedTime * _slowSectorThreshold) Then
                AddTimeLineCrossing = True
            End If

            ' The previous time is read before it is overwritten, so the gap is measured to
            ' whichever car last set this loop's time. If car A exits at 100.0 and car B at 101.2,
            ' car B gets 1.2. With no earlier crossing the gap stays Double.MaxValue.
            Dim myPreviousCrossingTime As Nullable(Of Double) = Nothing
            Dim myTimeElapsedSincePrevious As Double = Double.MaxValue

            If _loopPreviousCrossingTime.ContainsKey(sectorMessage.SectorName) Then
                myPreviousCrossingTime = _loopPreviousCrossingTime(sectorMessage.SectorName)
            End If

            'Save crossing time only if it is not slow crossing
            If Not AddTimeLineCrossing AndAlso Not myCarItem.ShouldIgnoreLoopCrossing(sectorMessage.SectorExitTime) Then
                _loopPreviousCrossingTime(sectorMessage.SectorName) = sectorMessage.SectorExitTime
            End If

            If myPreviousCrossingTime.HasValue Then
                myTimeElapsedSincePrevious = sectorMessage.SectorExitTime - myPreviousCrossingTime.Value
            End If

            ' A True result triggers re-ranking and resending of best messages for all cars, not
            ' only this one.
            If myCarItem.ProcessSectionCrossing(sectorMessage, myTimeElapsedSincePrevious, _noTowGap, _additionalSectors) Then
                RecalculateBestRanking()
                SendAllCarsBestMessages()
            End If

            Dim lastCrossingMessage = myCarItem.GetCarLastCrossingMessage
            If lastCrossingMessage Is Nothing = False Then

                ' Slow crossings are still passed to the car, but their crossing message is
                ' neither broadcast nor kept for initialization.
                If (AddTimeLineCrossing) = False Then

                    Me.myListOfMessages.Add(lastCrossingMessage)
                    Me.myListOfRawCrossings.Add(lastCrossingMessage)

                End If

            End If

        End If

    End Sub

    Private Sub SendAllCarsBestMessages()

        myListOfBestGeneratedMessages.Clear()

        For Each myTowCarItem As TowCarItem In _list
            SendBestMessage(myTowCarItem.GetCarBestMessage)
        Next

    End Sub

    Private Sub RecalculateBestRanking()

        ' Sorts ascending, so cars without a no-tow best lap (Double.MaxValue) come last, get -1
        ' and use up no position. Times 89.5, 90.1 and MaxValue give ranks 1, 2 and -1.
        Dim mySorted = _list.OrderBy(Function(x) x.NoTowBestRollingLapTime)
        Dim myPosition = 1
        For Each myItem In mySorted
            If myItem.NoTowBestRollingLapTime = Double.MaxValue Then
                myItem.NoTowRank = -1
            Else
                myItem.NoTowRank = myPosition
                myPosition += 1
            End If
        Next

    End Sub

    Private Sub SendMesssage(ByVal message As IUIUpdateMessage)
        myListOfMessages.Add(message)
        myListOfGeneratedMessages.Add(message)
    End Sub

    Private Sub SendBestMessage(ByVal message As IUIUpdateMessage)
        myListOfMessages.Add(message)
        myListOfBestGeneratedMessages.Add(message)
    End Sub

#End Region

#Region "Calculations"

    ''' <summary>
    ''' One TowCarItem per car, matched by CarNumber and created on the first timed message for that
    ''' car.
    ''' </summary>
    Private _list As New List(Of TowCarItem)
    Private _trackLength As Double = Double.MaxValue

#End Region


#Region "Loops"

    ''' <summary>
    ''' Every stored sector, lap and best-lap message, kept so Recalculate can replay them.
    ''' </summary>
    Private _allLoops As New List(Of IUIUpdateMessage)
    ''' <summary>
    ''' Holds the timed messages of one bulk refresh until they have been sorted and replayed;
    ''' emptied after each use.
    ''' </summary>
    Private _tempListofUIUpdateMessages As New List(Of IUIUpdateMessage)
    ''' <summary>
    ''' Latest non-slow, non-ignored exit time per sector name, shared by all cars.
    ''' </summary>
    Private _loopPreviousCrossingTime As New Dictionary(Of String, Double)

    Private _onTrackLoops As New List(Of String)

#End Region

End Class

''' <summary>
''' Timing details of one sector for slow-crossing checks. PreviousTimeLine receives the sector's
''' start time line.
''' </summary>
Public Class OnTrackLoopInformation
    Public Sub New(aPreviousTimeLine As String, aName As String, anExpectedTime As Double)
        Me.Name = aName
        Me.PreviousTimeLine = aPreviousTimeLine
        Me.ExpectedTime = anExpectedTime
    End Sub
    Public Property Name As String
    Public Property PreviousTimeLine As String
    Public Property ExpectedTime As Double
End Class
