' Turns per-car lap and pit analysis records into timed messages, each wrapped with a
' session-relative time in seconds and appended to myHistoricalMessagesCollection. ProcessLapData
' finds the car and passes each valid lap, in key order, to ProcessLap. ProcessLap adds messages
' in a fixed order: driver, lap-start heartbeat, sectors, lap completion, loop sectors, then
' sections. The pit-in and pit-out methods do the same for pit events. Feed times arrive in
' milliseconds; they are divided by 1000 and then have mySessionStartTime subtracted.
' hasReceivedReadHistory decides whether extra heartbeats and double-feed loop crossings are
' added.
Option Explicit On
Option Strict On

Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums

Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser, IConfigurableSSLMessageParser

#Region "Fields"

#End Region

#Region "Processing"

    ''' <summary>
    ''' An unknown carNumber is ignored. Laps with a null value or a lapNum of zero or less are
    ''' skipped, and the rest are processed in ascending dictionary key order.
    ''' </summary>
    Private Sub ProcessLapData(carNumber As String, carLaps As AlKamelCarLapsAnalysisObject, hasReceivedReadHistory As Boolean)
        Dim carRecord As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carNumber)
        If carRecord IsNot Nothing Then
            ' Before read history is received every batch is processed. Afterwards, a batch
            ' holding a single lap is dropped and only multi-lap batches go through.
            If Not hasReceivedReadHistory OrElse carLaps.laps.Count > 1 Then
                'process all as read history as live during the read history stage
                For Each lap As AlKamelLapAnalysisObject In carLaps.laps.Where(Function(kvp) kvp.Value IsNot Nothing AndAlso kvp.Value.lapNum > 0).OrderBy(Function(kvp) kvp.Key).Select(Function(kvp) kvp.Value)
                    ProcessLap(carRecord, lap, hasReceivedReadHistory)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Example: startTime 3,600,000 ms gives 3600 s and time 95,500 ms gives 95.5 s. With
    ''' mySessionStartTime 3000, messageTimeOffset is 695.5, the session time at which the lap ends.
    ''' The driver message is stamped at that lap-end time.
    ''' </summary>
    Private Sub ProcessLap(carRecord As AlKamelPremimumCar, lap As AlKamelLapAnalysisObject, hasReceivedReadHistory As Boolean)
        'lap.time is in milliseconds
        Dim lapElapsedTime As Double = lap.time / 1000
        Dim lapNumber As Integer = lap.lapNum
        'lap.startTime is in milliseconds
        Dim lapStartTime As Double = lap.startTime / 1000
        'messageTimeOffset is the time of the msg, timeSinceLapStarted
        Dim messageTimeOffset As Double = lapStartTime - mySessionStartTime + lapElapsedTime
        Dim driverName As String = carRecord.GetDriverName(lap.driver)
        Dim currentStatus As eTrackStatus = eTrackStatus.TS_GREEN
        If Not String.IsNullOrEmpty(driverName) Then
            AddDriverMessage(driverName, carRecord, messageTimeOffset)
        End If

        ' The heartbeat built here is timed from lapStartTime alone, so it lands at the lap's
        ' start (600 in the example above).
        AddLapStartMessage(lapStartTime, messageTimeOffset, carRecord)

        ' The result is the flag of the last non-null sector, or green if the lap has no sectors.
        ' It is then carried on the lap's BasicTimeCrossingMessage.
        currentStatus = ProcessLapSectors(carRecord, lap, lapStartTime, messageTimeOffset, hasReceivedReadHistory)

        AddLapMessages(carRecord, lapElapsedTime, lap.topSpeed, lapNumber, messageTimeOffset, lapStartTime, currentStatus)

        ' Loop sectors and sections are appended only after the lap completion wrapper has been
        ' added.
        ProcessLapLoopSectors(carRecord, lap, hasReceivedReadHistory)

        ProcessLapSections(carRecord, lap, hasReceivedReadHistory)
    End Sub

    ''' <summary>
    ''' Cars are matched on participant. Example: dayTime 3,700,000 ms with session start 3000 gives
    ''' an offset of 700. The "PitIn" double-feed crossing is added only before read history is
    ''' received.
    ''' </summary>
    Private Sub ProcessPitInData(carPitIns As AlKamelCarPitInsAnalysisObject, hasReceivedReadHistory As Boolean)
        Dim carRecord As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carPitIns.participant)
        If carRecord IsNot Nothing Then
            For Each pit In carPitIns.pits.Values.Where(Function(x) x IsNot Nothing)
                'pit.dayTime is in milliseconds
                Dim messageTimeOffset As Double = (pit.dayTime / 1000) - mySessionStartTime
                Dim pitWrapper As New MessageWrapper With {.SessionTime = messageTimeOffset}
                pitWrapper.Message.Add(New PitInMessage(carRecord.FullCarID, messageTimeOffset, pit.dayTime / 1000, pit.lapNumber, False))
                If Not hasReceivedReadHistory Then
                    pitWrapper.Message.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carRecord.FullCarID, "PitIn", mySessionStartTime, pit.dayTime / 1000))
                End If
                myHistoricalMessagesCollection.Add(pitWrapper)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works like ProcessPitInData. It also stamps a driver change at the pit-out time and converts
    ''' pitTime from milliseconds to seconds for the PitOutMessage.
    ''' </summary>
    Private Sub ProcessPitOutData(carPitOuts As AlKamelCarPitOutsAnalysisObject, hasReceivedReadHistory As Boolean)
        Dim carRecord As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carPitOuts.participant)
        If carRecord IsNot Nothing Then
            For Each pit In carPitOuts.pits.Values.Where(Function(x) x IsNot Nothing)
                'pit.dayTime is in milliseconds
                Dim messageTimeOffset As Double = (pit.dayTime / 1000) - mySessionStartTime
                If Not String.IsNullOrEmpty(carRecord.GetDriverName(pit.driver)) Then
                    AddDriverMessage(carRecord.GetDriverName(pit.driver), carRecord, messageTimeOffset)
                End If
                Dim pitWrapper As New MessageWrapper With {.SessionTime = messageTimeOffset}
                'pit.pitTime is in milliseconds
                pitWrapper.Message.Add(New PitOutMessage(carRecord.FullCarID, messageTimeOffset, pit.pitTime / 1000, pit.dayTime / 1000))
                If Not hasReceivedReadHistory Then
                    'dayTime is in milliseconds
                    pitWrapper.Message.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carRecord.FullCarID, "PitOut", mySessionStartTime, pit.dayTime / 1000))
                End If
                myHistoricalMessagesCollection.Add(pitWrapper)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Session time is lapStartTime relative to the session start. Remaining session time is
    ''' mySessionLength minus that value, so it goes negative once the start passes the session
    ''' length.
    ''' </summary>
    Private Sub AddLapStartMessage(lapStartTime As Double, lapElapsedTime As Double, carRecord As AlKamelPremimumCar)
        'lapStartTime is in seconds
        'lapElapsedTime is also in seconds
        Dim time As Double = lapStartTime - mySessionStartTime
        Dim wrapper As New MessageWrapper With {.SessionTime = time}
        wrapper.Message.Add(New HeartbeatMessage(eTrackStatus.TS_GREEN, myNumberOfRemainingLaps, mySessionLength - time, time, lapStartTime))
        myHistoricalMessagesCollection.Add(wrapper)
    End Sub

    ''' <summary>
    ''' The wrapper takes whatever offset the caller passes: the lap-end time from ProcessLap or the
    ''' pit-out time from ProcessPitOutData.
    ''' </summary>
    Private Sub AddDriverMessage(driverName As String, carRecord As AlKamelPremimumCar, lapElapsedTime As Double)
        'lapElapsedTime is in seconds
        Dim wrapper As New MessageWrapper With {.SessionTime = lapElapsedTime}
        wrapper.Message.Add(New DriverMessage("", driverName, carRecord.CarID, True))
        myHistoricalMessagesCollection.Add(wrapper)
    End Sub

    ''' <summary>
    ''' One wrapper at the lap-end offset holds the following, in order: a heartbeat, an optional
    ''' speed trap, optional micro-sector finish-line crossings and the BasicTimeCrossingMessage.
    ''' Afterwards the car's CurrentLapNumber moves past the completed lap.
    ''' </summary>
    Private Sub AddLapMessages(carRecord As AlKamelPremimumCar, lapTime As Double, topSpeed As Double, lapNumber As Integer, lapElapsedTime As Double, lapStartTime As Double, trackStatus As eTrackStatus)
        'lapTime is in seconds
        'lapNumber is the completed lap number
        'lapElapsedTime is in seconds

        Dim lapWrapper As New MessageWrapper With {.SessionTime = lapElapsedTime}
        lapWrapper.Message.Add(New HeartbeatMessage(eTrackStatus.TS_GREEN, myNumberOfRemainingLaps, mySessionLength - lapElapsedTime, lapElapsedTime, lapElapsedTime + mySessionStartTime))
        ' The speed trap is emitted only for a positive topSpeed. It is scaled by
        ' TopSpeedConversionFactor and reported on the "Speed1" trap.
        If topSpeed > 0 Then lapWrapper.Message.Add(New SpeedTrapCrossingMessage(carRecord.FullCarID, "Speed1", topSpeed * TopSpeedConversionFactor, lapNumber, -1, -1, lapElapsedTime, True))

        ' myDictOfInvalidedLaps maps a car to lap numbers to invalidate, with -1 meaning the next
        ' lap processed. Each entry is consumed once.
        Dim UnInvalidatedLap As Boolean = True
        If myDictOfInvalidedLaps.ContainsKey(carRecord.CarID) Then
            If myDictOfInvalidedLaps(carRecord.CarID).Contains(lapNumber) OrElse myDictOfInvalidedLaps(carRecord.CarID).Contains(-1) Then
                UnInvalidatedLap = False
                ' A specific lap number is removed alone, and the car key is dropped once its set
                ' is empty. A -1 entry survives this branch.
                If myDictOfInvalidedLaps(carRecord.CarID).Contains(lapNumber) Then
                    myDictOfInvalidedLaps(carRecord.CarID).Remove(lapNumber)
                    If myDictOfInvalidedLaps(carRecord.CarID).Count = 0 Then myDictOfInvalidedLaps.Remove(carRecord.CarID)
                Else
                    ' A match on -1 alone removes the whole car entry, including any specific lap
                    ' numbers still queued.
                    If myDictOfInvalidedLaps(carRecord.CarID).Contains(-1) Then
                        myDictOfInvalidedLaps.Remove(carRecord.CarID)
                    End If
                End If
            End If
        End If

        If myUseMicroSectorsAsMainSectors Then
            ' Definitions ending at "FL" are crossed at the lap-end feed time (lapStartTime +
            ' lapTime). A crossing is flagged as final when its definition is the last one in the
            ' list.
            Dim qr = myListOfMicroSectorDefinitions.Where(Function(x) x.SectorEndLine = "FL")
            For Each item In qr
                lapWrapper.Message.Add(New AdvSectorTimeLineCrossing(carRecord.FullCarID, item.SectorEndLine, lapStartTime + lapTime, -1, ReferenceEquals(item, myListOfMicroSectorDefinitions.Last), lapElapsedTime, False))
            Next
        End If

        Dim basicCross As New BasicTimeCrossingMessage(carRecord.FullCarID, lapTime, lapNumber, lapElapsedTime, False, False, lapStartTime + lapTime, trackStatus)
        ' An invalidated lap is excluded from best-lap handling and marked as a track-limits case
        ' through these two flags.
        basicCross.IgnoreForBest = Not UnInvalidatedLap
        basicCross.TrackLimits = Not UnInvalidatedLap
        lapWrapper.Message.Add(basicCross)
        myHistoricalMessagesCollection.Add(lapWrapper)

        ' Example: completing lap 12 sets CurrentLapNumber to 13.
        carRecord.CurrentLapNumber = lapNumber + 1
    End Sub

    ''' <summary>
    ''' Sectors are taken in dictionary enumeration order. Each sector's end offset is the lap start
    ''' plus the running total of sector times. Example: with sectors of 30.1 and 32.4 s, the
    ''' offsets are lapStart − sessionStart + 30.1, then + 62.5.
    ''' </summary>
    Private Function ProcessLapSectors(carRecord As AlKamelPremimumCar, lap As AlKamelLapAnalysisObject, lapStartTime As Double, lapElapsedTime As Double, hasReceivedReadHistory As Boolean) As eTrackStatus
        Dim runningTotal As Double = 0
        Dim currentStatus As eTrackStatus = eTrackStatus.TS_GREEN
        If lap.sectors Is Nothing Then Return currentStatus
        For Each sector As KeyValuePair(Of String, AlKamelSectorAnalysisObject) In lap.sectors.Where(Function(x) x.Value IsNot Nothing)
            Dim sectorTime As Double = sector.Value.time / 1000
            runningTotal += sectorTime
            Dim messageTimeOffset As Double = lapStartTime - mySessionStartTime + runningTotal
            ' Each sector overwrites currentStatus, so the returned value reflects only the last
            ' sector.
            currentStatus = GetTrackStatusFromTypeString(sector.Value.flag)
            Dim sectorWrapper As New MessageWrapper With {.SessionTime = messageTimeOffset}
            'compensating for potentially not having a live heartbeat with the correct lap elapsed time at the correct time
            If Not hasReceivedReadHistory Then
                sectorWrapper.Message.Add(New HeartbeatMessage(eTrackStatus.TS_GREEN, myNumberOfRemainingLaps, mySessionLength - messageTimeOffset, messageTimeOffset, messageTimeOffset + mySessionStartTime))
            End If
            If Not myUseMicroSectorsAsMainSectors Then
                ' The key is converted with CDbl to detect the final sector by comparing it with
                ' myNumberOfSectors. A key that is not numeric makes this conversion throw.
                Dim sectMsg As New AdvSectorTimeLineCrossing(carRecord.FullCarID, sector.Key, messageTimeOffset + mySessionStartTime, sectorTime, CDbl(sector.Key) = myNumberOfSectors, messageTimeOffset, True, currentStatus)
                sectorWrapper.Message.Add(sectMsg)
            Else
                ' In micro-sector mode, main sectors get an "S" prefix, which keeps their line
                ' names apart from micro-sector names.
                Dim sectMsg As New AdvSectorTimeLineCrossing(carRecord.FullCarID, "S" & sector.Key, messageTimeOffset + mySessionStartTime, sectorTime, CDbl(sector.Key) = myNumberOfSectors, messageTimeOffset, True, currentStatus)
                sectorWrapper.Message.Add(sectMsg)
            End If
            myHistoricalMessagesCollection.Add(sectorWrapper)
        Next

        Return currentStatus
    End Function

    ''' <summary>
    ''' Loop crossings are sorted by dayTime. Only keys mapped to a non-empty name in
    ''' myLoopIndexNameDictionary produce messages. A heartbeat precedes each crossing whatever the
    ''' read-history state.
    ''' </summary>
    Private Sub ProcessLapLoopSectors(carRecord As AlKamelPremimumCar, lap As AlKamelLapAnalysisObject, hasReceivedReadHistory As Boolean)
        If lap.loopSectors IsNot Nothing Then
            For Each loopSector As KeyValuePair(Of Integer, AlKamelLoopAnalysisObject) In lap.loopSectors.Where(Function(x) x.Value IsNot Nothing).OrderBy(Function(x) x.Value.dayTime)
                Dim sectorTime As Double = loopSector.Value.dayTime / 1000
                Dim messageTimeOffset As Double = sectorTime - mySessionStartTime
                If myLoopIndexNameDictionary.ContainsKey(loopSector.Key) Then
                    Dim loopName As String = myLoopIndexNameDictionary(loopSector.Key)
                    If Not String.IsNullOrEmpty(loopName) Then
                        Dim sectorWrapper As New MessageWrapper With {.SessionTime = messageTimeOffset}
                        'compensating for potentially not having a live heartbeat with the correct lap elapsed time at the correct time
                        sectorWrapper.Message.Add(New HeartbeatMessage(eTrackStatus.TS_GREEN, myNumberOfRemainingLaps, mySessionLength - messageTimeOffset, messageTimeOffset, messageTimeOffset + mySessionStartTime))
                        If myUseMicroSectorsAsMainSectors Then
                            'loop name here is something like 1.15
                            Dim qr = myListOfMicroSectorDefinitions.Where(Function(x) x.SectorEndLine = loopName)
                            For Each item In qr
                                sectorWrapper.Message.Add(New AdvSectorTimeLineCrossing(carRecord.FullCarID, item.SectorEndLine, sectorTime, -1, ReferenceEquals(item, myListOfMicroSectorDefinitions.Last), messageTimeOffset, False))
                            Next
                        End If
                        ' The last argument is true only for loop index 0.
                        sectorWrapper.Message.Add(New LoopCrossingMessage(carRecord.FullCarID, loopName, sectorTime, messageTimeOffset, loopSector.Key = 0))

                        ' Loops listed in myListOfLoopsToExclude still get a LoopCrossingMessage
                        ' but are not passed to the double-feed manager.
                        If Not myListOfLoopsToExclude.Contains(loopName) Then
                            sectorWrapper.Message.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carRecord.FullCarID, loopName, mySessionStartTime, sectorTime))
                        End If

                        myHistoricalMessagesCollection.Add(sectorWrapper)
                    End If
                End If
            Next
            ' A finish-line "FL" crossing follows, built only when loopSectors exists. It
            ' recomputes the same lap-end offset that ProcessLap uses.
            Dim lapElapsedTime As Double = lap.time / 1000
            Dim lapStartTime As Double = lap.startTime / 1000
            Dim messageTimeOffset2 As Double = lapStartTime - mySessionStartTime + lapElapsedTime
            'compensating for potentially not having a live heartbeat with the correct lap elapsed time at the correct time
            Dim sectorWrapper2 As New MessageWrapper With {.SessionTime = messageTimeOffset2 - 0.0001}
            sectorWrapper2.Message.Add(New HeartbeatMessage(eTrackStatus.TS_GREEN, myNumberOfRemainingLaps, mySessionLength - messageTimeOffset2, messageTimeOffset2, messageTimeOffset2 + mySessionStartTime))
            sectorWrapper2.Message.Add(New LoopCrossingMessage(carRecord.FullCarID, "FL", lapStartTime + lapElapsedTime, messageTimeOffset2, True))
            If Not myListOfLoopsToExclude.Contains("FL") Then
                sectorWrapper2.Message.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carRecord.FullCarID, "FL", mySessionStartTime, lapStartTime + lapElapsedTime))
            End If
            myHistoricalMessagesCollection.Add(sectorWrapper2)
        End If
    End Sub

#End Region
End Class
