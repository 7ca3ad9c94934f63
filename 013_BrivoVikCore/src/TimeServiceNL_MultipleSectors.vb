' Turns timing-service feed messages into timing messages for a track split into several sectors.
' Loop-definition messages (ID 12) collect timing loops, and the first message with any other ID
' then builds the sector list and appends a track information message to that output. Lap data (ID
' 6) is held back per car in a queue; a sector crossing (ID 7) for the same car releases it right
' behind its own messages. A one-shot timer, re-armed every 100 ms, submits anything held for 2
' seconds or more. The message path and the timer thread share the queue, so both touch it only
' under myListOfLapMessagesLockObject.
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports NLog

''' <summary>
''' The GUID in this attribute matches the one the constructor parses into myProtocolGUID.
''' </summary>
<TSMessageParser("{BC050506-AA8A-4F9D-84EC-0793CAE4C530}", "Time Service (Multiple Sectors)", "1.0.0")>
Public Class TimeServiceNL_MultipleSectors
    Inherits TimeServiceNL

    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' True while loop definitions are arriving; the first message with another ID clears it and
    ''' triggers BuildTrackMessage.
    ''' </summary>
    Private myIsInTrackDefinitionMode As Boolean = False
    ''' <summary>
    ''' Loop definitions keyed by loop ID; the first definition seen for an ID is kept and later
    ''' ones are ignored.
    ''' </summary>
    Private myTimingLoops As New Dictionary(Of Integer, TimingLoop)
    ''' <summary>
    ''' Stays Nothing until BuildTrackMessage runs, and HandleSectorTimeCrossingMessage returns
    ''' Nothing until then, so sector crossings before the track is built are dropped.
    ''' </summary>
    Private mySectors As List(Of SectorInfo)
    Private myListOfLoopDefinitions As New List(Of Object)

    ''' <summary>
    ''' One-shot timer, since its period is Timeout.Infinite; HandleTimerTick re-arms it at the end
    ''' of each tick, so ticks never overlap. It starts 100 ms after the instance is created.
    ''' </summary>
    Private myLapMessageTimer As New Threading.Timer(AddressOf HandleTimerTick, Nothing, 100, Timeout.Infinite)
    Private myStopTimer As Boolean = False
    ''' <summary>
    ''' Lap message batches waiting for a sector crossing or for the 2-second timeout; it is filled
    ''' on the message path and drained by the timer, always under the lock object below.
    ''' </summary>
    Private myListOfLapMessages As New List(Of LapMessageHolder)
    Private myListOfLapMessagesLockObject As New Object

    Private Class LapMessageHolder
        Public Property CarID As String = ""
        Public Property Messages As BaseTimingMessage()
        Public Property OtherMessageCounter As Integer = 0
        ''' <summary>
        ''' Set when the holder is created, which is when the lap data was handled; HandleTimerTick
        ''' compares it with the current time.
        ''' </summary>
        Public Property TimeReceived As DateTime = DateTime.Now
        Public Sub New(aCarID As String, aMessages As BaseTimingMessage())
            CarID = aCarID
            Messages = aMessages
        End Sub
    End Class

    Private Class TimingLoop
        Public Property ID As Integer
        Public Property Name As String
        Public Property IsFinish As Boolean
        ''' <summary>
        ''' Index of the sector this loop starts, or -1 when the definition had no
        ''' FirstLoopOfSection.
        ''' </summary>
        Public Property StartOfSector As Integer
        ''' <summary>
        ''' Index of the sector this loop ends, or -1 when the definition had no LastLoopOfSection.
        ''' </summary>
        Public Property EndOfSector As Integer
        Public Property IsPitIn As Boolean
        Public Property IsPitOut As Boolean
        Public Property LoopDistance As Integer
    End Class

    Public Sub New()
        MyBase.New()
        myProtocolGUID = Guid.Parse("BC050506-AA8A-4F9D-84EC-0793CAE4C530")
    End Sub

    Protected Overrides Function HandleMessage(aDataID As Integer, aDict As Dictionary(Of String, String), messageTime As Date) As BaseTimingMessage()
        Dim xResult As BaseTimingMessage() = Nothing
        Select Case aDataID
            Case 6
                xResult = HandleLapDataMessage(aDict, False)

                ' Lap messages are not returned now: the output becomes only what
                ' IncrementLapMessages yields, and the lap batch is queued under the car ID for
                ' later release.
                If (xResult IsNot Nothing) Then
                    'Save all these messages and check for:
                    '- What comes before

                    'Also increment around all messages accumulated until now (except track-info which needs to be first)
                    Dim xOtherMessages As List(Of BaseTimingMessage) = IncrementLapMessages()

                    'Find CarID for all these messages
                    Dim xCarID As String = ""
                    ' The last BasicTimeCrossingMessage in the batch decides the car ID. If none
                    ' is found the batch is not queued.
                    For i As Integer = 0 To xResult.Count - 1
                        If (GetType(BasicTimeCrossingMessage).IsAssignableFrom(xResult(i).GetType())) Then
                            xCarID = CType(xResult(i), BasicTimeCrossingMessage).CarID
                        End If
                    Next
                    If (xCarID <> "") Then
                        Dim xMessageHolder As New LapMessageHolder(xCarID, xResult)
                        SyncLock (myListOfLapMessagesLockObject)
                            myListOfLapMessages.Add(xMessageHolder)
                        End SyncLock
                    End If

                    xResult = xOtherMessages.ToArray
                End If
            Case 7
                Dim xSectorMessages As BaseTimingMessage() = HandleSectorTimeCrossingMessage(aDict)

                'Set the CarID if there's a PIT or SectorTime message
                Dim xCarID As String = ""

                'Add sector and pit messages
                If (xSectorMessages IsNot Nothing) Then

                    ' The last AdvSectorTimeLineCrossing decides which car's held lap messages are
                    ' released.
                    For i As Integer = 0 To xSectorMessages.Count - 1
                        If (GetType(AdvSectorTimeLineCrossing).IsAssignableFrom(xSectorMessages(i).GetType())) Then
                            xCarID = CType(xSectorMessages(i), AdvSectorTimeLineCrossing).CompetitorNumber
                        End If
                    Next

                    If (xCarID <> "") Then
                        ' Held lap messages are placed after the sector messages, so the crossing
                        ' always precedes the lap data it belongs to.
                        Dim xOtherLapMessages As List(Of BaseTimingMessage) = GetAllMessagesForCarID(xCarID)
                        Dim xNewLapMessages As List(Of BaseTimingMessage) = xSectorMessages.ToList
                        xNewLapMessages.AddRange(xOtherLapMessages)
                        xSectorMessages = xNewLapMessages.ToArray
                    End If

                    Dim xTotalLapMessages As List(Of BaseTimingMessage) = xSectorMessages.ToList
                    xTotalLapMessages.AddRange(IncrementLapMessages())

                    xResult = xTotalLapMessages.ToArray
                End If
            Case 12
                myIsInTrackDefinitionMode = True
                ' HandleLoopDefinitionDataMessage returns Nothing on every path, so this branch
                ' returns Nothing and the track message check below is never reached for ID 12.
                xResult = HandleLoopDefinitionDataMessage(aDict)

                'Also increment only the accumulated laps
                If (xResult IsNot Nothing) Then

                    Dim xTotalLapMessages As List(Of BaseTimingMessage) = xResult.ToList
                    xTotalLapMessages.AddRange(IncrementLapMessages())

                    xResult = xTotalLapMessages.ToArray
                End If

                Return xResult
            Case Else
                xResult = MyBase.HandleMessage(aDataID, aDict, messageTime)

                If (xResult IsNot Nothing) Then
                    'Also increment only the accumulated laps
                    Dim xTotalLapMessages As List(Of BaseTimingMessage) = xResult.ToList
                    xTotalLapMessages.AddRange(IncrementLapMessages())

                    xResult = xTotalLapMessages.ToArray
                End If
        End Select

        ' Fires once per block of loop definitions, on the first message of another ID. Union
        ' appends the track message at the end and also removes duplicate entries from the
        ' combined result.
        If (aDataID <> 12 AndAlso myIsInTrackDefinitionMode) Then
            myIsInTrackDefinitionMode = False

            'Build and insert track message
            Dim xTrackInfoMessage As BaseTimingMessage = BuildTrackMessage()
            If (xResult Is Nothing) Then
                xResult = {xTrackInfoMessage}
            Else
                xResult = xResult.Union({xTrackInfoMessage}).ToArray()
            End If
        End If

        Return xResult
    End Function

    ''' <summary>
    ''' Removes and returns every held batch for the car. The backward loop lets RemoveAt run
    ''' without skipping entries; reversing afterwards restores arrival order. For example, batches
    ''' A then B for car 7 are collected as B, A and flattened as A's messages followed by B's.
    ''' </summary>
    Private Function GetAllMessagesForCarID(aCarID As String) As List(Of BaseTimingMessage)
        Dim xTempLapMessagesArray As New List(Of BaseTimingMessage())
        SyncLock (myListOfLapMessagesLockObject)
            For i As Integer = myListOfLapMessages.Count - 1 To 0 Step -1
                If (myListOfLapMessages(i).CarID = aCarID) Then
                    xTempLapMessagesArray.Add(myListOfLapMessages(i).Messages)
                    myListOfLapMessages.RemoveAt(i)
                End If
            Next
        End SyncLock
        xTempLapMessagesArray.Reverse()

        Dim xTempLapMessage As New List(Of BaseTimingMessage)
        For Each xMessageArray In xTempLapMessagesArray
            For Each xMessage In xMessageArray
                xTempLapMessage.Add(xMessage)
            Next
        Next

        Return xTempLapMessage
    End Function

    ''' <summary>
    ''' Returns an empty list in every case, so callers that append it add nothing.
    ''' </summary>
    Private Function IncrementLapMessages() As List(Of BaseTimingMessage)
        Dim xResult As New List(Of BaseTimingMessage)
        Dim xTempLapMessagesArray As New List(Of BaseTimingMessage())
        Return xResult
    End Function

    ''' <summary>
    ''' Releases batches held for 2 seconds or more. For example, a batch queued at t = 0 is
    ''' submitted on the first tick at or after t = 2.0 s, roughly within 100 ms of that. It uses
    ''' the same backward-removal and reverse as GetAllMessagesForCarID, so batches go out in
    ''' arrival order.
    ''' </summary>
    Private Sub HandleTimerTick(state As Object)
        If (myStopTimer) Then
            Return
        End If

        Try
            Dim xTempLapMessagesArray As New List(Of BaseTimingMessage())
            SyncLock (myListOfLapMessagesLockObject)
                For i As Integer = myListOfLapMessages.Count - 1 To 0 Step -1
                    Dim xLapMessage As LapMessageHolder = myListOfLapMessages(i)

                    Dim xSpan As TimeSpan = DateTime.Now - xLapMessage.TimeReceived
                    If (xSpan.TotalSeconds >= 2) Then
                        xTempLapMessagesArray.Add(xLapMessage.Messages)
                        myListOfLapMessages.RemoveAt(i)
                    End If
                Next
            End SyncLock
            xTempLapMessagesArray.Reverse()

            Dim xTempLapMessage As New List(Of BaseTimingMessage)
            For Each xMessageArray In xTempLapMessagesArray
                For Each xMessage In xMessageArray
                    xTempLapMessage.Add(xMessage)
                Next
            Next

            ' Submitted from the timer thread, not as a HandleMessage return value; an empty list
            ' is passed when nothing has expired.
            SubmitBaseTimingMessages(xTempLapMessage)

        Catch e As Exception
            logger.[Error](e, "{E85075AD-A867-48D9-9265-9636D09189BF}", "Error TimeService lap message timer")
        End Try

        ' Re-arming sits after the Try block, so a failed tick is logged and the timer still keeps
        ' running until myStopTimer is set.
        If (Not myStopTimer) Then
            myLapMessageTimer.Change(100, Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Builds driver, pit and sector-split messages for one loop crossing. It returns Nothing when
    ''' any required field is missing or unparsable, or when the heat, car or loop is unknown.
    ''' </summary>
    Private Function HandleSectorTimeCrossingMessage(aDict As Dictionary(Of String, String)) As BaseTimingMessage()


        If (mySectors Is Nothing OrElse mySectors.Count = 0) Then
            Return Nothing
        End If

        Dim xResult As New List(Of BaseTimingMessage)
        Dim xEnrollmentID As String = ""
        Dim xDriverID As String = ""

        'Check HeatID
        Dim xHeatID As String = ""
        If (Not aDict.TryGetValue("HeatID", xHeatID)) Then
            Return Nothing
        End If

        If Not IsHeatActive(xHeatID) Then
            Return Nothing
        End If

        ' Double.MaxValue means the heat has no usable start time; all times below are made
        ' relative to this start.
        Dim xStartTimeHeat As Double = GetStartTimeOfHeat(xHeatID)
        If xStartTimeHeat = Double.MaxValue Then
            Return Nothing
        End If

        'Check CarID
        If (Not aDict.TryGetValue("EnrollmentID", xEnrollmentID)) Then
            Return Nothing
        End If

        Dim xCar As Car = Nothing
        If (Not Cars.TryGetValue(xEnrollmentID, xCar)) Then
            Return Nothing
        End If

        'Add driver if available
        Dim xDriver As Driver
        If (aDict.TryGetValue("DriverID", xDriverID)) Then
            If (Drivers.TryGetValue(xDriverID, xDriver)) Then
                ' The driver message is added first, so it precedes pit and sector messages in the
                ' result.
                xResult.Add(New DriverMessage("", xDriver.DriverName, xCar.CarNumber, True))
            End If
        End If


        Dim xLastLoopIDString As String = ""
        If (Not aDict.TryGetValue("LastLoopID", xLastLoopIDString)) Then
            Return Nothing
        End If

        Dim xLastLoopID As Integer
        If (Not Integer.TryParse(xLastLoopIDString, xLastLoopID)) Then
            Return Nothing
        End If

        Dim xLoopDefinition As TimingLoop = Nothing
        If (Not myTimingLoops.TryGetValue(xLastLoopID, xLoopDefinition)) Then
            Return Nothing
        End If

        Dim xTODString As String = ""
        If (Not aDict.TryGetValue("LastTOD", xTODString)) Then
            Return Nothing
        End If

        Dim xTODLong As Long
        If (Not Long.TryParse(xTODString, xTODLong)) Then
            Return Nothing
        End If

        ' LastTOD is divided by 1,000,000 before heat-relative times are taken, so 3723500000
        ' becomes 3723.5 and a heat start of 3600.0 gives 123.5.
        Dim xCurTime As Double = xTODLong / 1000000

        If xTODLong = Long.MaxValue Then
            Return Nothing
        End If

        'Check for PIT-IN
        If xLoopDefinition.IsPitIn AndAlso Not xCar.IsInPits Then
            xResult.Add(New PitInMessage(xCar.CarNumber, CDbl(xCurTime - xStartTimeHeat), CDbl(xCurTime - xStartTimeHeat)))
            xCar.IsInPits = True
        End If
        If xLoopDefinition.IsPitOut AndAlso xCar.IsInPits Then
            xResult.Add(New PitOutMessage(xCar.CarNumber, CDbl(xCurTime - xStartTimeHeat), Double.MaxValue, CDbl(xCurTime - xStartTimeHeat)))
            xCar.IsInPits = False
        End If

        ' The loop ID is passed to a String parameter and converted implicitly. A loop that ends a
        ' sector reports its own ID as the timeline; a finish loop that ends no sector reports the
        ' end timeline of the last sector instead.
        If GetSectorFromEndTimeline(xLastLoopID) IsNot Nothing Then
            'Add sector time split message
            xResult.Add(New AdvSectorTimeLineCrossing(xCar.CarNumber, xLastLoopIDString, CDbl(xCurTime - xStartTimeHeat), Double.MaxValue, xLoopDefinition.IsFinish, CDbl(xCurTime - xStartTimeHeat), False))
        Else
            If (xLoopDefinition.IsFinish) Then
                'Add sector time split message
                xResult.Add(New AdvSectorTimeLineCrossing(xCar.CarNumber, mySectors(mySectors.Count - 1).EndTimeLine, CDbl(xCurTime - xStartTimeHeat), Double.MaxValue, xLoopDefinition.IsFinish, CDbl(xCurTime - xStartTimeHeat), False))
            End If
        End If

        Return xResult.ToArray()
    End Function

    ''' <summary>
    ''' Linear search; if several sectors share an end timeline, the first in sorted order wins.
    ''' </summary>
    Private Function GetSectorFromEndTimeline(aTimelineID As String) As SectorInfo
        If (mySectors Is Nothing OrElse mySectors.Count = 0) Then
            Return Nothing
        End If

        For Each xSector As SectorInfo In mySectors
            If (xSector.EndTimeLine = aTimelineID) Then
                Return xSector
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Records one timing loop. Flag fields count as true only when, after trimming, they equal
    ''' "1"; anything else or a missing key gives false.
    ''' </summary>
    Private Function HandleLoopDefinitionDataMessage(aDict As Dictionary(Of String, String)) As BaseTimingMessage()
        'ID
        Dim xLoopIDString As String = ""
        If (Not aDict.TryGetValue("LoopID", xLoopIDString)) Then
            Return Nothing
        End If

        Dim xLoopID As Integer
        If (Not Integer.TryParse(xLoopIDString, xLoopID)) Then
            Return Nothing
        End If

        Dim xLoopName As String = ""
        If (Not aDict.TryGetValue("LoopName", xLoopName)) Then
            Return Nothing
        End If

        Dim xIsFinish As Boolean = False
        Dim xIsFinishString As String = ""
        If (aDict.TryGetValue("IsFinish", xIsFinishString)) Then
            xIsFinishString = xIsFinishString.Trim
            xIsFinish = xIsFinishString = "1"
        End If

        Dim xIsPitIn As Boolean = False
        Dim xIsPitInString As String = ""
        If (aDict.TryGetValue("IsPitIn", xIsPitInString)) Then
            xIsPitInString = xIsPitInString.Trim
            xIsPitIn = xIsPitInString = "1"
        End If

        Dim xInPitLane As Boolean = False
        Dim xInPitLaneString As String = ""
        If (aDict.TryGetValue("InPitLane", xInPitLaneString)) Then
            xInPitLaneString = xInPitLaneString.Trim
            xInPitLane = xInPitLaneString = "1"
        End If

        Dim xIsPitOut As Boolean = False
        Dim xIsPitOutString As String = ""
        If (aDict.TryGetValue("IsPitOut", xIsPitOutString)) Then
            xIsPitOutString = xIsPitOutString.Trim
            xIsPitOut = xIsPitOutString = "1"
        End If

        Dim xFirstLoopOfSection As Integer = -1
        Dim xFirstLoopOfSectionString As String = ""
        If (aDict.TryGetValue("FirstLoopOfSection", xFirstLoopOfSectionString)) Then
            ' A missing key leaves -1, but an unparsable value makes TryParse set 0, which
            ' BuildTrackMessage treats as a valid sector index.
            Integer.TryParse(xFirstLoopOfSectionString, xFirstLoopOfSection)
        End If

        Dim xLastLoopOfSection As Integer = -1
        Dim xLastLoopOfSectionString As String = ""
        If (aDict.TryGetValue("LastLoopOfSection", xLastLoopOfSectionString)) Then
            Integer.TryParse(xLastLoopOfSectionString, xLastLoopOfSection)
        End If

        Dim xLoopDistance As Integer = -1
        Dim xLoopDistanceString As String = ""
        If (aDict.TryGetValue("Position", xLoopDistanceString)) Then
            If (Integer.TryParse(xLoopDistanceString, xLoopDistance)) Then
                ' The quotient is stored back into an Integer with banker's rounding: 12500
                ' becomes 12, 13500 becomes 14, and an unparsable Position gives 0.
                xLoopDistance = xLoopDistance / 1000.0
            End If
        End If

        '>Not sure about the flags AFTER the PIT.
        'Fix it for some flags:
        If xInPitLane AndAlso Not xIsPitOut Then xIsPitIn = True

        If Not myTimingLoops.ContainsKey(xLoopID) Then
            Dim xLoopDefinition As New TimingLoop With {
                .ID = xLoopID,
                .Name = xLoopName,
                .IsFinish = xIsFinish,
                .StartOfSector = xFirstLoopOfSection,
                .EndOfSector = xLastLoopOfSection,
                .IsPitIn = xIsPitIn,
                .IsPitOut = xIsPitOut,
                .LoopDistance = xLoopDistance
            }

            myTimingLoops.Add(xLoopID, xLoopDefinition)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Rebuilds mySectors from scratch out of loops that have both sector indices set. A loop ends
    ''' up as the start line of sector StartOfSector and the end line of sector EndOfSector; for
    ''' example, a loop with indices 2 and 1 closes sector 1 and opens sector 2. A missing sector
    ''' for either index is created on demand.
    ''' </summary>
    Private Function BuildTrackMessage() As AdvTrackInformationMessage
        'Create sectors:
        mySectors = New List(Of SectorInfo)
        For Each xLoopDefinition In myTimingLoops.Values
            If (xLoopDefinition.StartOfSector >= 0 AndAlso xLoopDefinition.EndOfSector >= 0) Then
                Dim xFoundStart As Boolean = False
                Dim xFoundEnd As Boolean = False
                For Each xSector As SectorInfo In mySectors
                    If (xSector.SectorIndex = xLoopDefinition.StartOfSector) Then
                        xSector.StartTimeLine = xLoopDefinition.ID
                        xFoundStart = True
                    End If
                    If (xSector.SectorIndex = xLoopDefinition.EndOfSector) Then
                        xSector.EndTimeLine = xLoopDefinition.ID
                        xFoundEnd = True
                    End If

                    ' Stops scanning once both indices are matched; when both are equal, a single
                    ' sector receives both lines.
                    If (xFoundStart) Then
                        If (xFoundEnd) Then
                            Exit For
                        End If
                    End If
                Next
                If Not xFoundStart Then
                    Dim xSector = New SectorInfo("", xLoopDefinition.ID, "", -1, False, False)
                    xSector.SectorIndex = xLoopDefinition.StartOfSector
                    mySectors.Add(xSector)
                End If
                If Not xFoundEnd Then
                    Dim xSector = New SectorInfo("", "", xLoopDefinition.ID, -1, False, False)
                    xSector.SectorIndex = xLoopDefinition.EndOfSector
                    mySectors.Add(xSector)
                End If
            End If
        Next
        ' Sectors are named S1, S2 and so on in index order, not in the order the loops arrived.
        mySectors.Sort(Function(x, y) x.SectorIndex.CompareTo(y.SectorIndex))

        Dim xTrackLength As Integer = 1000
        For i As Integer = 0 To mySectors.Count - 1
            mySectors(i).SectorName = "S" + (i + 1).ToString()
            ' The track length is fixed at 1000 and split evenly, so four sectors get 250 each.
            mySectors(i).SectorLength = xTrackLength / mySectors.Count
        Next

        Return New AdvTrackInformationMessage(mySectors,
                                              New List(Of SectorInfo),
                                              New List(Of SectorInfo),
                                              New List(Of SpeedTrapInfo),
                                              New List(Of SectorInfo),
                                              "TimeService Track",
                                              xTrackLength,
                                              10,
                                              "", False)

    End Function

    Protected Overrides Sub HandleSessionNameChange()
        MyBase.HandleSessionNameChange()
    End Sub

    ''' <summary>
    ''' No start-up messages are sent; the track message only appears after loop definitions have
    ''' arrived.
    ''' </summary>
    Public Overrides Function GetInitializationMessages() As BaseTimingMessage()
        Return Nothing
    End Function

End Class
