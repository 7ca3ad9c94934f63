' Turns individual timing events from the feed (pit entry and exit, sector and section times, loop
' passings, finish-line laps, session info and track limits) into arrays of BaseTimingMessage for
' the rest of the pipeline. Most handlers follow the same path: check the required JSON fields,
' convert the millisecond "dayTime" to seconds of day, subtract mySessionStartTime to get elapsed
' time, and swap the raw participant id for the car's FullCarID when the car is in myCars. Every
' handler except the finish-line and session-info ones returns Nothing while mySessionStartTime is
' still Double.MaxValue, so one of those two must set the start first. Car objects carry pit state
' between calls: pit-out stores LastPitOutTime, which later pit-in and finish-line messages read,
' and sector crossings held back by the loop handler during a stop are released at pit-out.
' Finish-line handling also keeps myLapsHashSet and myDictOfInvalidedLaps across calls to drop
' repeated laps and flag invalidated ones.
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports Newtonsoft.Json.Linq
Imports BeldeVel.Core.NETStandard.Logging
Imports GalveZa.Core.Definitions.TrackMaps

Partial Public Class AlKamelPremiumProtocol
    Implements BrivoVik.Core.Definitions.Communication.ISocketTSMessageParser
    Implements BrivoVik.Core.Definitions.Communication.IDatabaseReplayTSMessageParser
    Implements BrivoVik.Core.Definitions.Communication.ITextReplayTSMessageParser
    Implements BrivoVik.Core.Definitions.Communication.IConfigurableSSLMessageParser

    ''' <summary>
    ''' Builds a pit-entry event from the loop crossings the double feed manager derives for
    ''' "PitIn", a heartbeat and a PitInMessage, in that order. Example: dayTime 36000500 ms gives
    ''' 36000.5 s; with a session start of 35000 s the elapsed time is 1000.5 s.
    ''' </summary>
    Protected Overridable Function HandlePitInMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"dayTime", "driver", "participant"}) Then
            Return Nothing
        End If
        ' Double.MaxValue means no session start has been set yet, so no elapsed time can be
        ' computed.
        If mySessionStartTime = Double.MaxValue Then Return Nothing

        Dim retList = New List(Of BaseTimingMessage)

        ' dayTime arrives as integer milliseconds of day; dividing by 1000 gives fractional
        ' seconds, e.g. 45123456 becomes 45123.456.
        Dim accurracyTOD As Double = CType(ajObj("dayTime"), Long) / 1000
        Dim accuracyElapsed As Double = accurracyTOD - mySessionStartTime

        Dim carId As String = ajObj("participant")
        ' An unknown participant still produces messages under its raw id, but no pit state is
        ' updated for it.
        Dim carExists = myCars.FirstOrDefault(Function(x) x.CarId = carId)
        If carExists IsNot Nothing Then
            carId = carExists.FullCarID

            ' Check for out-of-order PitIn: if the car already exited the pits
            ' after this event occurred, discard the stale message.
            If accuracyElapsed < carExists.LastPitOutTime AndAlso carExists.LastPitOutTime <> Double.MaxValue Then
                Return Nothing
            End If

            ' SetPitIn runs only after the stale check, so a discarded pit-in leaves the car's pit
            ' state untouched. Example: LastPitOutTime 1200.0 and a pit-in at elapsed 1150.0
            ' returns Nothing. A LastPitOutTime of Double.MaxValue never discards.
            carExists.SetPitIn()
        End If

        'Add messages to cause KO and sectorCrossing event
        Dim KOMessage As HeartbeatMessage = New HeartbeatMessage(eTrackStatus.Offtrack, myNumberOfRemainingLaps, mySessionLength - accuracyElapsed, accuracyElapsed, accurracyTOD)
        Dim pitInMessage As PitInMessage = New PitInMessage(carId, accuracyElapsed, accurracyTOD)

        ' The manager's crossings go first in the array, ahead of the heartbeat and the pit-in
        ' message.
        retList.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carId, "PitIn", mySessionStartTime, accurracyTOD))

        retList.Add(KOMessage)
        retList.Add(pitInMessage)
        Return retList.ToArray
    End Function


    ''' <summary>
    ''' Pit exit works like pit entry, but also records the exit time on the car, can emit a driver
    ''' change, and releases any sector crossings that were held back while the car was in the pits.
    ''' </summary>
    Protected Overridable Function HandlePitOutMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"dayTime", "driver", "participant", "pitTime"}) Then Return Nothing
        If mySessionStartTime = Double.MaxValue Then Return Nothing
        Dim retList = New List(Of BaseTimingMessage)

        Dim accurracyTOD As Double = CType(ajObj("dayTime"), Long) / 1000
        Dim accuracyElapsed As Double = accurracyTOD - mySessionStartTime

        ' pitTime is the time spent in the pit in milliseconds, e.g. 32500 becomes 32.5 s.
        Dim pitEntryDuration As Double = CType(ajObj("pitTime"), Long) / 1000
        Dim carId As String = ajObj("participant")
        Dim carExists = myCars.FirstOrDefault(Function(x) x.CarId = carId)
        If carExists IsNot Nothing Then
            carId = carExists.FullCarID
            ' Stored before SetPitOut. HandlePitInMessage uses it to drop pit-in events timed
            ' earlier than this exit, and HandleFinishLineMessage uses it to recompute the first
            ' lap in non-race sessions.
            carExists.LastPitOutTime = accuracyElapsed
            carExists.SetPitOut()
        End If

        'Add messages to cause KO and sectorCrossing event
        Dim KOMessage As HeartbeatMessage = New HeartbeatMessage(eTrackStatus.Offtrack, myNumberOfRemainingLaps, mySessionLength - accuracyElapsed, accuracyElapsed, accurracyTOD)
        Dim pitOutMessage As PitOutMessage = New PitOutMessage(carId, accuracyElapsed, pitEntryDuration, accurracyTOD)

        retList.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carId, "PitOut", mySessionStartTime, accurracyTOD))

        retList.Add(KOMessage)
        retList.Add(pitOutMessage)
        ' The driver index is resolved through the car, so unknown cars get no DriverMessage, and
        ' an empty name adds none either.
        If (ajObj("driver") IsNot Nothing) AndAlso (carExists IsNot Nothing) Then
            Dim driverName As String = carExists.GetDriverName(CType(ajObj("driver"), Integer))
            If (Not String.IsNullOrEmpty(driverName)) Then
                Dim DriverM = New DriverMessage("", driverName, carId, True)
                retList.Add(DriverM)
            End If
        End If

        ' Add pending sector messages captured during the pit stop
        If carExists IsNot Nothing AndAlso carExists.PendingSectorMessagesForPitOut.Count > 0 Then
            ' Crossings queued by HandleLoopMessage go after the pit-out message. The list is then
            ' cleared so each queued crossing is released only once.
            retList.AddRange(carExists.PendingSectorMessagesForPitOut)
            carExists.PendingSectorMessagesForPitOut.Clear()
        End If

        Return retList.ToArray
    End Function

    ''' <summary>
    ''' A negative "time" means the sector has no valid time; it is then kept as -1 rather than
    ''' converted.
    ''' </summary>
    Protected Overridable Function HandleSectorMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"dayTime", "sector", "time", "participant"}) Then Return Nothing
        If mySessionStartTime = Double.MaxValue Then Return Nothing
        Dim retList = New List(Of BaseTimingMessage)

        Dim time As Long = CType(ajObj("time"), Long)
        Dim sectorTime As Double = -1
        ' Example: 31245 becomes 31.245 s, while -1 leaves sectorTime at -1.
        If time >= 0 Then sectorTime = time / 1000

        Dim accurracyTOD As Double = CType(ajObj("dayTime"), Long) / 1000
        Dim accuracyElapsed As Double = accurracyTOD - mySessionStartTime

        Dim carId As String = ajObj("participant")
        Dim sector As Integer = CType(ajObj("sector"), Integer)

        'Add heartbeat message to recalculate cars on track
        Dim KOMessage As HeartbeatMessage = New HeartbeatMessage(eTrackStatus.Offtrack, myNumberOfRemainingLaps, mySessionLength - accuracyElapsed, accuracyElapsed, accurracyTOD)


        ' Ensures exactly one crossing per message: the one for a known car when a driver field is
        ' present, or otherwise the raw-id fallback below.
        Dim carCrossingAdded As Boolean = False
        retList.Add(KOMessage)
        If ajObj("driver") IsNot Nothing Then
            Dim CarExists = myCars.FirstOrDefault(Function(x) x.CarId = carId)
            If CarExists IsNot Nothing Then
                If Not carCrossingAdded Then
                    If Not myUseMicroSectorsAsMainSectors Then
                        ' The sector number is used as the label. The final flag is set when the
                        ' sector equals myNumberOfSectors, and the last argument is False only for
                        ' sector 1. With 3 sectors, sector 3 is labeled "3" and marked final.
                        Dim scMessage As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(CarExists.FullCarID, CType(sector, String), accurracyTOD, sectorTime, sector = myNumberOfSectors, accuracyElapsed, (sector <> 1))
                        retList.Add(scMessage)
                    Else
                        ' In micro-sector mode the label becomes "S" plus the number. A negative
                        ' time here returns an empty array, so even the heartbeat already added is
                        ' dropped.
                        If sectorTime < 0 Then
                            ' Invalid sector time
                            Return {}
                        End If
                        Dim scMessage As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(CarExists.FullCarID, "S" & CType(sector, String), accurracyTOD, sectorTime, sector = myNumberOfSectors, accuracyElapsed, (sector <> 1))
                        retList.Add(scMessage)
                    End If
                    carCrossingAdded = True
                End If

                'Add DriverMessage
                Dim driverName As String = CarExists.GetDriverName(CType(ajObj("driver"), Integer))
                If (Not String.IsNullOrEmpty(driverName)) Then
                    Dim DriverM = New DriverMessage("", driverName, CarExists.FullCarID, True)
                    retList.Add(DriverM)
                End If
            End If
        End If
        ' Used for unknown cars or messages without a driver field. It uses the raw participant id
        ' and the plain numeric label, even in micro-sector mode, and never checks for a negative
        ' time.
        If Not carCrossingAdded Then
            'Add simple AdvSectorTimeLineCrossing
            Dim Scm As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(carId, CType(sector, String), accurracyTOD, sectorTime, sector = myNumberOfSectors, accuracyElapsed, (sector <> 1))
            retList.Add(Scm)
            carCrossingAdded = True
        End If

        Return retList.ToArray
    End Function

    ''' <summary>
    ''' A section time is reported at its exit, so the entry is reconstructed by subtracting the
    ''' section time. Example: dayTime 50010.0 s and time 8000 ms put the IN crossing at 50002.0 s
    ''' and the OUT crossing at 50010.0 s, and elapsed times shift the same way.
    ''' </summary>
    Private Function HandleSectionMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"dayTime", "name", "time", "participant"}) Then Return Nothing
        If mySessionStartTime = Double.MaxValue Then Return Nothing
        Dim retList = New List(Of BaseTimingMessage)

        Dim sectionTime As Double = CType(ajObj("time"), Long) / 1000
        Dim accurracyTOD As Double = CType(ajObj("dayTime"), Long) / 1000
        Dim accuracyElapsed As Double = accurracyTOD - mySessionStartTime

        Dim carId As String = ajObj("participant")
        Dim sectionName As String = ajObj("name")
        Dim alKamelCar = myCars.FirstOrDefault(Function(x) x.CarId = carId)
        If alKamelCar IsNot Nothing Then
            carId = alKamelCar.FullCarID
        End If

        'Add heartbeat message to recalculate cars on track
        Dim KOMessage As HeartbeatMessage = New HeartbeatMessage(eTrackStatus.Offtrack, myNumberOfRemainingLaps, mySessionLength - accuracyElapsed, accuracyElapsed, accurracyTOD)
        ' Section crossings are never final and carry False as the last argument, unlike sector
        ' crossings.
        Dim scMessage As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(carId, sectionName, accurracyTOD, sectionTime, False, accuracyElapsed, False)

        'add the corresponding loop crossings (IN & OUT)
        retList.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carId, sectionName.ToUpper() & "-IN", mySessionStartTime, accurracyTOD - sectionTime))
        retList.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carId, sectionName.ToUpper() & "-OUT", mySessionStartTime, accurracyTOD))

        retList.Add(New LoopCrossingMessage(carId, sectionName.ToUpper() & "-IN", accurracyTOD - sectionTime, accuracyElapsed - sectionTime, False))
        retList.Add(New LoopCrossingMessage(carId, sectionName.ToUpper() & "-OUT", accurracyTOD, accuracyElapsed, False))


        retList.Add(KOMessage)
        retList.Add(scMessage)
        Return retList.ToArray
    End Function


    Private Function HandleLoopMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"dayTime", "loop", "dayTime", "participant"}) Then Return Nothing
        If mySessionStartTime = Double.MaxValue Then Return Nothing
        Dim retList = New List(Of BaseTimingMessage)

        Dim lapTime As Double = -1
        If ajObj("accumTime") IsNot Nothing AndAlso ajObj("accumTime").Type <> JTokenType.Null Then lapTime = CType(ajObj("accumTime"), Long) / 1000
        Dim accurracyTOD As Double = CType(ajObj("dayTime"), Long) / 1000
        Dim accuracyElapsed As Double = accurracyTOD - mySessionStartTime

        Dim carId As String = ajObj("participant")
        Dim alKamelCar = myCars.FirstOrDefault(Function(x) x.CarId = carId)
        If alKamelCar IsNot Nothing Then
            carId = alKamelCar.FullCarID
        End If
        ' Loop 0 is special-cased below: it is exempt from deferral during pit stops, and it sets
        ' the last flag of the LoopCrossingMessage.
        Dim loop_num As Integer = ajObj("loop")
        Dim loopName As String = ""
        ' A loop number missing from the dictionary, or mapped to an empty name, yields an empty
        ' array rather than Nothing.
        If myLoopIndexNameDictionary.ContainsKey(loop_num) Then
            loopName = myLoopIndexNameDictionary.Item(loop_num)
            If String.IsNullOrEmpty(loopName) Then
                Return retList.ToArray
            End If
        Else
            Return retList.ToArray
        End If

        If myUseMicroSectorsAsMainSectors Then
            ' Handle microSectors
            Dim microSectors As IEnumerable(Of MicroSectorDefinition) = myListOfMicroSectorDefinitions.Where(Function(s) s.SectorEndLine = loopName)
            For Each ms As MicroSectorDefinition In microSectors
                If carId.StartsWith("SC") Then
                    retList.Add(New SafetyCarMessage(carId, ms.SectorEndLine, accuracyElapsed, accurracyTOD, False, False, myIsLeMans))
                Else
                    Dim r As New AdvSectorTimeLineCrossing(carId, ms.SectorEndLine, accurracyTOD, -1, ms Is myListOfMicroSectorDefinitions.Last(), accuracyElapsed, False)
                    ' The crossing is queued for HandlePitOutMessage instead of emitted when
                    ' blocking applies, the loop is not 0, and the car has seen a start/finish
                    ' crossing in the pits. ShouldBlockLoopCrossingInPits returns False for
                    ' Nothing, so alKamelCar is not Nothing when HasReceivedSFInPits is read.
                    If ShouldBlockLoopCrossingInPits(alKamelCar) AndAlso loop_num <> 0 AndAlso alKamelCar.HasReceivedSFInPits Then
                        alKamelCar.PendingSectorMessagesForPitOut.Add(r)
                    Else
                        retList.Add(r)
                    End If
                End If
            Next
        End If


        ' Excluded loops skip the double feed manager entirely. Otherwise the manager is called
        ' even while blocked, and only its result is dropped.
        If Not myListOfLoopsToExclude.Contains(loopName) Then
            Dim List As BaseTimingMessage() = myDoubleFeedManager.ProcessExternalLoopCrossing(carId, loopName, mySessionStartTime, accurracyTOD)
            If Not ShouldBlockLoopCrossingInPits(alKamelCar) Then
                retList.AddRange(List)
            End If
        End If

        ' The raw loop crossing ignores the exclusion list but is still suppressed while blocking
        ' applies.
        If Not ShouldBlockLoopCrossingInPits(alKamelCar) Then
            retList.Add(New LoopCrossingMessage(carId, loopName, accurracyTOD, accuracyElapsed, loop_num = 0))
        End If
        Return retList.ToArray
    End Function

    ''' <summary>
    ''' True only when the blocking option is on and a known car is currently in the pits; an
    ''' unknown car never blocks.
    ''' </summary>
    Private Function ShouldBlockLoopCrossingInPits(alKamelCar As AlKamelPremimumCar) As Boolean
        Return _blockLoopCrossingsInPits AndAlso
               alKamelCar IsNot Nothing AndAlso alKamelCar.IsInPits
    End Function

    ''' <summary>
    ''' This handler is not gated on the session start because it derives the start itself from
    ''' dayTime minus elapsedTime. Example: 46800000 ms and 1800000 ms give a start of 45000 s.
    ''' </summary>
    Protected Overridable Function HandleFinishLineMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"dayTime", "elapsedTime", "lapTime", "participant"}) Then Return Nothing
        Dim retList = New List(Of BaseTimingMessage)

        Dim accurracyTODLong As Long = CType(ajObj("dayTime"), Long)
        Dim accurracyTOD As Double = accurracyTODLong / 1000

        Dim accuracyElapsedLong As Long = CType(ajObj("elapsedTime"), Long)
        Dim accuracyElapsed = accuracyElapsedLong / 1000

        ' Runs before the throttle and duplicate checks, so even messages dropped later still feed
        ' the session start.
        UpdateSessionStartTime(accurracyTOD - accuracyElapsed)

        Dim lapTime As Double = CType(ajObj("lapTime"), Long) / 1000

        ' An absent lapNumber stays -1. A present but unparsable one becomes 0, because TryParse
        ' writes 0 on failure. Both go to the non-positive branch at the end.
        Dim lapNumber = -1
        If MessageHasRequiredFields(ajObj, {"lapNumber"}) Then
            Integer.TryParse(CType(ajObj("lapNumber"), String), lapNumber)
        End If

        Dim carId As String = ajObj("participant")
        Dim carExists = myCars.FirstOrDefault(Function(x) x.CarId = carId)
        If carExists IsNot Nothing Then
            carId = carExists.FullCarID

            ' Throttle crossing blocking: skip SF entirely during pits when enabled
            If _throttleSFCrossingsInPits AndAlso carExists.IsSFBlockedByInPitsThrottle() Then
                Return retList.ToArray
            End If

            carExists.HandleSFCrossing()
        End If

        'Add messages to cause KO and sectorCrossing event
        Dim KOMessage As HeartbeatMessage = New HeartbeatMessage(eTrackStatus.Offtrack, myNumberOfRemainingLaps, mySessionLength - accuracyElapsed, accuracyElapsed, accurracyTOD)
        Dim Slm As BasicTimeCrossingMessage = New BasicTimeCrossingMessage(carId, lapTime, lapNumber, accuracyElapsed, False, False, accurracyTOD, eTrackStatus.Offtrack)

        'Record finish line crossing time
        If carExists IsNot Nothing Then
            ' CType rounds to whole seconds, e.g. 45123.6 becomes 45124.
            carExists.LastSFCrossingTimeOfDay = CType(accurracyTOD, Long)
        End If

        retList.Add(KOMessage)
        If ajObj("driver") IsNot Nothing AndAlso carExists IsNot Nothing Then
            Dim driverName As String = carExists.GetDriverName(CType(ajObj("driver"), Integer))
            If (Not String.IsNullOrEmpty(driverName)) Then
                Dim DriverM = New DriverMessage("", driverName, carId, True)
                retList.Add(DriverM)
            End If
        End If

        'Avoid duplicate lap time crossing from Al Kamel messages
        Dim newLaptimeIndex As String = carId & CType(accuracyElapsedLong, String) & CType(accurracyTODLong, String)
        If myLapsHashSet.Contains(newLaptimeIndex) Then
            Return Nothing
        Else
            myLapsHashSet.Add(newLaptimeIndex)
        End If

        'manage invalidated laps
        Dim lapIsValid As Boolean = True

        If lapNumber > 0 Then
            ' Each car maps to lap numbers to invalidate, with -1 meaning the next lap. Each entry
            ' is consumed once. Example: entry {5, -1} makes lap 5 invalid and leaves {-1}. Lap 6
            ' is then invalid and the key is removed, so lap 7 is valid.
            If (Not myDictOfInvalidedLaps.ContainsKey(carId)) OrElse (myDictOfInvalidedLaps.ContainsKey(carId)) AndAlso (myDictOfInvalidedLaps.Item(carId).Contains(lapNumber) = False) AndAlso (myDictOfInvalidedLaps.Item(carId).Contains(-1) = False) Then
                'everything seems OK
            Else
                'manage this
                lapIsValid = False
                If (myDictOfInvalidedLaps.Item(carId).Contains(lapNumber)) Then
                    myDictOfInvalidedLaps.Item(carId).Remove(lapNumber)
                    If (myDictOfInvalidedLaps.Item(carId).Count = 0) Then
                        myDictOfInvalidedLaps.Remove(carId)
                    End If
                Else
                    If (myDictOfInvalidedLaps.Item(carId).Contains(-1)) Then
                        'remove the key- all the laps of this car are cancelled
                        myDictOfInvalidedLaps.Remove(carId)
                    End If
                End If
            End If

            ' An invalid lap is both excluded from best times and flagged as a track-limits lap.
            Slm.IgnoreForBest = Not lapIsValid
            Slm.TrackLimits = Not lapIsValid

            If carExists IsNot Nothing Then
                ' The car's current lap is the one after the lap just completed.
                carExists.CurrentLapNumber = lapNumber + 1
            End If

            'fix the lap time for the outlap in P/Q sessions (to avoid that the outlap into pitlane influences the real lap time)
            If (lapNumber = 1) AndAlso (mySessionType <> eSessionType.Race) AndAlso (carExists IsNot Nothing) AndAlso (carExists.LastPitOutTime < accuracyElapsed) Then
                Slm.LapTime = accuracyElapsed - carExists.LastPitOutTime
            End If

            retList.Add(Slm)
            ' The -1 arguments stand for values this message does not carry.
            retList.Add(New LaptimeResultsUpdateMessage(carId, lapNumber, -1, -1, -1, accuracyElapsed))
            Return retList.ToArray
        Else
            ' Laps numbered 0 or -1 skip validity checks, lap counting and the results update.
            retList.Add(Slm)
            Return retList.ToArray
        End If
    End Function

    ''' <summary>
    ''' Sets session name, type, speed-unit factor and start time, and resets state when the session
    ''' changes. Returns an event message, a session info message and a NoTiming heartbeat, in that
    ''' order.
    ''' </summary>
    Private Function HandleSessionInfoMessage(ajObj As JObject, rawMessageDateTime As DateTime) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"name", "eventShortName", "type"}) Then Return Nothing
        Me.mySessionName = CType(ajObj("name"), String)
        Dim eventName As String = CType(ajObj("eventShortName"), String)
        Dim champName As String = CType(ajObj("champShortName"), String)
        Dim sessionType As String = CType(ajObj("type"), String)
        Me.mySessionDbId = ajObj("sessionDbId")
        If CType(ajObj("unitOfMeasure"), String) = "US" Then
            ' 1.60934 converts miles to kilometres for feeds in US units.
            Me.TopSpeedConversionFactor = 1.60934
        Else
            Me.TopSpeedConversionFactor = 1.0
        End If


        ' A session is identified by its championship, event and session names joined together.
        ' The first message only stores it; a different one later calls ResetVariables before
        ' storing the new one.
        If myCurrentSessionName = "" Then
            myCurrentSessionName = champName & eventName & mySessionName
        Else
            If (champName & eventName & mySessionName) <> myCurrentSessionName Then
                ResetVariables()
                myCurrentSessionName = champName & eventName & mySessionName
            End If
        End If


        ' With Formula E, a RACE-type session whose name contains "qualifying" is treated as
        ' qualifying below.
        If champName = "ABB FIA Formula E World Championship" Then
            myDefaultCategoryName = "FormulaE"
        End If


        ' An unlisted type string leaves mySessionType as it was.
        Select Case sessionType
            Case "FREE_PRACTICE", "QUALIFYING_BESTLAP", "QUALIFYING_BEST_LAP", "QUALIFYING_AVERAGE", "WARMUP"
                mySessionType = eSessionType.QualifyingOrPractice
            Case "RACE"
                If myDefaultCategoryName = "FormulaE" Then
                    If mySessionName.ToLower().Contains("qualifying") Then
                        mySessionType = eSessionType.QualifyingOrPractice
                    Else
                        mySessionType = eSessionType.Race
                    End If
                Else
                    mySessionType = eSessionType.Race
                End If
        End Select

        Dim eventM = New EventMessage(champName & " " & eventName, rawMessageDateTime)

        Dim SessionInfoMessage = New SessionInfoMessage(mySessionDbId, mySessionName, mySessionType, Me, rawMessageDateTime)
        SessionInfoMessage.SessionTimeOfDayMode = eSessionTimeOfDayMode.Stopped

        If (ajObj("utcOffset") IsNot Nothing) Then
            myUTCOffset = CType(ajObj("utcOffset"), Double)
            SessionInfoMessage.UTCOffset = myUTCOffset
        End If

        ' "date" is the start in milliseconds. SessionStartTime is copied into the message only
        ' when UpdateSessionStartTime reports a change.
        If (ajObj("date") IsNot Nothing) Then
            Dim startTod As Long = CType(ajObj("date"), Long)
            If UpdateSessionStartTime(startTod / 1000) Then
                SessionInfoMessage.SessionStartTime = mySessionStartTime
            End If
        End If

        Dim heaertbeatM = New HeartbeatMessage(eTrackStatus.NoTiming, -1, -1, -1, -1)
        Return {eventM, SessionInfoMessage, heaertbeatM}
    End Function

    ''' <summary>
    ''' Reads timing.session.trackLimits when both levels are JSON objects and appends the resulting
    ''' messages. Exceptions are logged, not rethrown, so retList keeps whatever was added before
    ''' the failure.
    ''' </summary>
    Private Sub ProcessSessionTrackLimits(timingObject As JObject, retList As List(Of BaseTimingMessage))
        Try
            If timingObject("session") IsNot Nothing AndAlso
               TypeOf timingObject("session") Is JObject Then
                Dim sessionObj = CType(timingObject("session"), JObject)
                Dim trackLimitsToken = sessionObj("trackLimits")
                If trackLimitsToken IsNot Nothing AndAlso TypeOf trackLimitsToken Is JObject Then
                    Dim tlMessage = HandleTrackLimitsMessage(CType(trackLimitsToken, JObject))
                    If tlMessage IsNot Nothing Then
                        retList.AddRange(tlMessage)
                    End If
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, "{B7D4E9A2-3C61-4F8B-A5D0-9E2C7F1B6A84}",
                         "Error processing timing.session.trackLimits object")
        End Try
    End Sub

End Class
