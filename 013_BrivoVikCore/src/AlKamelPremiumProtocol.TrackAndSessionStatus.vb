' Turns track, session-entry and session-status JSON objects into timing messages for this
' protocol parser. The track handler reads the sector count, timing loops and sections, can build
' micro-sectors between consecutive loops, merges sectors and speed traps from the double-feed
' manager, drops conflicting sectors with a desktop alert, and returns one
' AdvTrackInformationMessage. The entry handler passes each entry to HandleEntryItem, and the
' status handler updates start time, length, lap counts and stopped time. It then emits a
' SessionInfoMessage and, unless the session is complete, a HeartbeatMessage. These handlers share
' instance fields such as the loop dictionary, micro-sector definitions, session start time and
' read-history flags, so each result depends on what earlier messages left there.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BeldeVel.Core.NETStandard.Logging
Imports Newtonsoft.Json.Linq
Imports System.Data
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers.TrackDefinition
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BeldeVel.Core.NETStandard.Helpers

Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser
    Implements IConfigurableSSLMessageParser

#Region "JSON parsing"
    Private Function HandleTrackMessage(ajObj As JObject) As BaseTimingMessage()

        ' A missing or non-object "info" yields Nothing, not an empty array.
        If ajObj("info") Is Nothing OrElse Not TypeOf ajObj("info") Is JObject Then
            Return Nothing
        End If

        Dim infoObj = CType(ajObj("info"), JObject)

        ' Defaults to 1 when "numberOfSectors" is absent; a present but unparsable value leaves 0,
        ' because TryParse writes 0 on failure.
        Dim microSectorsPerLap As Integer = 1

        If infoObj("numberOfSectors") IsNot Nothing Then
            Integer.TryParse(CStr(infoObj("numberOfSectors")), microSectorsPerLap)
        End If

        ' Stores the reported sector count before the micro-sector branch below may replace the
        ' local value.
        myNumberOfSectors = microSectorsPerLap

        If infoObj("name") IsNot Nothing Then
            ' Exact name match after lower-casing, so "Le Mans" and "LE MANS" both count but "Le
            ' Mans 24" does not.
            myIsLeMans = infoObj("name").ToString().ToLower() = "le mans"
        End If

        If infoObj("timingLoops") IsNot Nothing AndAlso TypeOf infoObj("timingLoops") Is JObject Then

            Dim loopsObj = CType(infoObj("timingLoops"), JObject)

            For Each loopProp As JProperty In loopsObj.Properties()

                If loopProp.Value IsNot Nothing AndAlso
                   GetType(JObject).IsAssignableFrom(loopProp.Value.GetType()) AndAlso
                   JsonHelpers.MessageHasRequiredFields(CType(loopProp.Value, JObject), "index", "name") Then

                    Dim loopName As String = CStr(loopProp.Value!name)

                    ' Strips the underscore from these two loop names only; all other names are
                    ' kept as sent.
                    If loopName = "POR_IN" Then loopName = "PORIN"
                    If loopName = "POR_OUT" Then loopName = "POROUT"

                    ' The JSON index converts to the Integer key; a later loop with the same index
                    ' overwrites the earlier name.
                    If Not myLoopIndexNameDictionary.ContainsKey(loopProp.Value!index) Then
                        myLoopIndexNameDictionary.Add(loopProp.Value!index, String.Empty)
                    End If

                    myLoopIndexNameDictionary(loopProp.Value!index) = loopName

                End If

            Next

            ' Micro-sectors are rebuilt only when auto-generation is on and at least one loop is
            ' known; otherwise any existing definitions are kept unchanged.
            If myAutoGenerateMicroSectors AndAlso
               myLoopIndexNameDictionary.Any() Then

                myListOfMicroSectorDefinitions.Clear()

                Dim orderedLoops As List(Of KeyValuePair(Of Integer, String)) = myLoopIndexNameDictionary.OrderBy(Function(kvp) kvp.Key).ToList()

                ' Pairs each loop with the next one by index. For example, loops 0 "SF", 1 "I1", 2
                ' "FL" give MS1 SF→I1 and MS2 I1→FL.
                For i As Integer = 0 To orderedLoops.Count - 2

                    Dim startLoop = orderedLoops(i)
                    Dim endLoop = orderedLoops(i + 1)

                    myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition("MS" & (i + 1).ToString(), startLoop.Value, endLoop.Value))

                Next

                ' Closes the lap from the last loop back to the first, so the example above adds
                ' MS3 FL→SF. A single loop produces no micro-sectors at all.
                If orderedLoops.Count > 1 Then

                    Dim startLoop = orderedLoops.Last()
                    Dim endLoop = orderedLoops.First()

                    myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition("MS" & (orderedLoops.Count).ToString(), startLoop.Value, endLoop.Value))

                End If

            End If

        End If

        Dim sectorInfos As New List(Of SectorInfo)

        If infoObj("sections") IsNot Nothing AndAlso TypeOf infoObj("sections") Is JObject Then

            Dim sectionsObj = CType(infoObj("sections"), JObject)

            For Each sectionProp As JProperty In sectionsObj.Properties()

                If sectionProp.Value IsNot Nothing AndAlso
                   GetType(JObject).IsAssignableFrom(sectionProp.Value.GetType()) AndAlso
                   JsonHelpers.MessageHasRequiredFields(CType(sectionProp.Value, JObject), "name") Then

                    ' Every section becomes a sector whose start and end lines are both its own
                    ' name, with length 1 and best times blocked on in- and out-laps.
                    sectorInfos.Add(New SectorInfo(aSectorName:=CStr(sectionProp.Value!name),
                                                   aStartTimeLine:=CStr(sectionProp.Value!name),
                                                   aEndTimeLine:=CStr(sectionProp.Value!name),
                                                   aSectorLength:=1,
                                                   aBlockBestOnInLap:=True, aBlockBestOnOutLap:=True))

                End If

            Next

        End If

        Dim microSectorInfos As New List(Of SectorInfo)

        ' In micro-sector mode the micro-sectors are the on-track sectors and the numbered S
        ' sectors go into the non-track list. Otherwise the numbered sectors are on-track and the
        ' micro-sectors go to the double-feed manager.
        If myUseMicroSectorsAsMainSectors AndAlso myListOfMicroSectorDefinitions.Count > 0 Then

            For msi As Integer = 0 To myListOfMicroSectorDefinitions.Count - 1

                Dim microSectorDef As MicroSectorDefinition = myListOfMicroSectorDefinitions(msi)

                ' Only the last micro-sector blocks a best on the in-lap and only the first blocks
                ' it on the out-lap.
                microSectorInfos.Add(New SectorInfo(aSectorName:=microSectorDef.SectorName,
                                                    aStartTimeLine:=microSectorDef.SectorStartLine,
                                                    aEndTimeLine:=microSectorDef.SectorEndLine,
                                                    aSectorLength:=1000,
                                                    aBlockBestOnInLap:=msi = myListOfMicroSectorDefinitions.Count - 1, aBlockBestOnOutLap:=msi = 0))

            Next

            ' With 3 sectors this adds S1 "S3"→"S1", then S2 "S1"→"S2" and S3 "S2"→"S3" below, so
            ' S1 starts at the line that ends the lap.
            sectorInfos.Add(New SectorInfo(aSectorName:="S1",
                                           aStartTimeLine:="S" & microSectorsPerLap,
                                           aEndTimeLine:="S1",
                                           aSectorLength:=1000,
                                           aBlockBestOnInLap:=False, aBlockBestOnOutLap:=True))

            For i As Integer = 1 To microSectorsPerLap - 2
                sectorInfos.Add(New SectorInfo(aSectorName:="S" & (i + 1).ToString(),
                                               aStartTimeLine:="S" & (i).ToString(),
                                               aEndTimeLine:="S" & (i + 1).ToString(),
                                               aSectorLength:=1000,
                                               aBlockBestOnInLap:=False, aBlockBestOnOutLap:=False))
            Next

            If microSectorsPerLap > 1 Then
                sectorInfos.Add(New SectorInfo(aSectorName:="S" & microSectorsPerLap,
                                               aStartTimeLine:="S" & (microSectorsPerLap - 1).ToString(),
                                               aEndTimeLine:="S" & microSectorsPerLap,
                                               aSectorLength:=1000,
                                               aBlockBestOnInLap:=True, aBlockBestOnOutLap:=False))
            End If

            ' From here the count is the number of micro-sectors, which sizes the lap length and
            ' sector count in the result.
            microSectorsPerLap = myListOfMicroSectorDefinitions.Count

        Else

            ' Same numbering as above but with bare line numbers. With 3 sectors this gives S1
            ' "3"→"1", S2 "1"→"2" and S3 "2"→"3". With a count of 0 only S1 "0"→"1" is added.
            microSectorInfos.Add(New SectorInfo("S1", microSectorsPerLap.ToString(), "1", 1000, False, True))

            For i As Integer = 1 To microSectorsPerLap - 2
                microSectorInfos.Add(New SectorInfo("S" & (i + 1).ToString(), i.ToString(), (i + 1).ToString(), 1000, False, False))
            Next

            If microSectorsPerLap > 1 Then
                microSectorInfos.Add(New SectorInfo("S" & microSectorsPerLap.ToString(), (microSectorsPerLap - 1).ToString(), microSectorsPerLap.ToString(), 1000, True, False))
            End If

            For lci As Integer = 0 To myListOfMicroSectorDefinitions.Count - 1

                Dim currentMicroSectorDef As MicroSectorDefinition = myListOfMicroSectorDefinitions(lci)

                ' Each micro-sector is registered with one start and one end line, so GetSectors
                ' below can return it as a non-track sector.
                myDoubleFeedManager.AddSector(currentMicroSectorDef.SectorName, New List(Of String) From {currentMicroSectorDef.SectorStartLine}, New List(Of String) From {currentMicroSectorDef.SectorEndLine})

            Next

        End If

        Dim speedTraps As New List(Of SpeedTrapInfo)

        ' The fixed "Speed1" trap comes first, ahead of any speed traps the double-feed manager
        ' returns.
        If _isSpeedTrapDefined Then
            Dim st As New SpeedTrapInfo("Speed1", 0)
            speedTraps.Add(st)
        End If

        For Each st As SpeedTrapInfo In myDoubleFeedManager.GetSpeedTraps()
            speedTraps.Add(st)
        Next

        For Each sector In myDoubleFeedManager.GetSectors()

            ' Name comparison ignores case, so "ms1" is treated as a duplicate of "MS1".
            If Not sectorInfos.Any(Function(existingSector) existingSector.SectorName.Equals(sector.SectorName, System.StringComparison.InvariantCultureIgnoreCase)) Then
                sectorInfos.Add(sector)
            Else
                DevComponents.DotNetBar.Controls.DesktopAlert.Show($"Ignored non-track sector '{sector.SectorName}': same name already exists.", DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight)
            End If

        Next

        ' Each candidate is tested in a fixed order: duplicate name, duplicate start/end pair,
        ' name clash with an on-track sector, then name clash with a speed trap. Only the first
        ' failing test raises an alert, and the sector is dropped.
        Dim verifiedSectorInfos As New List(Of SectorInfo)

        For Each sector In sectorInfos

            Dim hasSectorWithSameName As Boolean = verifiedSectorInfos.Any(Function(existingSector) existingSector.SectorName.Equals(sector.SectorName, System.StringComparison.InvariantCultureIgnoreCase))
            ' Start and end lines are compared case-sensitively, unlike names.
            Dim hasSectorWithSameStartEndLines As Boolean = verifiedSectorInfos.Any(Function(existingSector) existingSector.StartTimeLine = sector.StartTimeLine AndAlso existingSector.EndTimeLine = sector.EndTimeLine)
            Dim hasConflictingOnTrackSector As Boolean = microSectorInfos.Any(Function(existingSector) existingSector.SectorName.Equals(sector.SectorName, System.StringComparison.InvariantCultureIgnoreCase))
            Dim hasConflictingSpeedTrapSector As Boolean = speedTraps.Any(Function(existingSpeedTrap) existingSpeedTrap.SpeedTrapName.Equals(sector.SectorName, System.StringComparison.InvariantCultureIgnoreCase))

            If hasSectorWithSameName Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show($"Ignored non-track sector '{sector.SectorName}': same name already exists.", DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight)
            ElseIf hasSectorWithSameStartEndLines Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show($"Ignored non-track sector '{sector.SectorName}': same Start/End lines already exist ({sector.StartTimeLine}, {sector.EndTimeLine}).", DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight)
            ElseIf hasConflictingOnTrackSector Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show($"Ignored non-track sector '{sector.SectorName}': conflicts with on-track sector.", DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight)
            ElseIf hasConflictingSpeedTrapSector Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show($"Ignored non-track sector '{sector.SectorName}': conflicts with a speed trap.", DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight)
            Else
                verifiedSectorInfos.Add(sector)
            End If

        Next

        sectorInfos = verifiedSectorInfos

        Dim loopInfos As New List(Of LoopInfo)

        ' Loop indexes come straight from the JSON keys; every loop from the dictionary is typed
        ' Other.
        For Each kvp In myLoopIndexNameDictionary

            loopInfos.Add(New LoopInfo(kvp.Value, -1, kvp.Key, eLoopType.Other))

        Next

        If _isSpeedTrapDefined Then

            ' The speed-trap, pit-in and pit-out loops take the current list count as their index,
            ' so each new loop is numbered after those already listed.
            loopInfos.Add(New LoopInfo("Speed1", -1, loopInfos.Count, eLoopType.SpeedTrap))

        End If

        loopInfos.Add(New LoopInfo("PitIn", -1, loopInfos.Count, eLoopType.PitIn))
        loopInfos.Add(New LoopInfo("PitOut", -1, loopInfos.Count, eLoopType.PitOut))

        ' Replaces the previously stored loop list with the one built here.
        myTrackLoops = loopInfos

        ' Used only when the info object has no "shortName".
        Dim trackName As String = "Al Kamel Premium Track"

        If infoObj("shortName") IsNot Nothing Then
            trackName = CStr(infoObj("shortName"))
        End If

        ' Lap length is 1000 per sector, matching the sector lengths above; 3 sectors give 3000.
        Dim result As New AdvTrackInformationMessage(microSectorInfos, New List(Of SectorInfo), New List(Of SectorInfo), speedTraps, sectorInfos, loopInfos, trackName, microSectorsPerLap * 1000, 10, microSectorsPerLap, False)

        Return New BaseTimingMessage() {result}

    End Function

    Private Function HandleSessionEntryMessage(ajObj As JObject) As BaseTimingMessage()

        Dim resultMessages As New List(Of BaseTimingMessage)

        For Each entryProp As JProperty In ajObj.Properties

            Try

                ' Null or empty entry values are skipped. A value that is not a JSON object fails
                ' the cast and is logged below.
                If entryProp.Value IsNot Nothing AndAlso
                   entryProp.Value.Count() > 0 Then
                    resultMessages.AddRange(HandleEntryItem(entryProp.Name, CType(entryProp.Value, JObject)))
                End If

            Catch ex As Exception
                ' Logging inside the loop means a failing entry is skipped while the remaining
                ' entries are still processed.
                logger.Error(ex, "{50659A47-F53D-4BF8-8FBF-8CB3CC2C81A0}", "Error processing timing.session entry object")
            End Try

        Next

        Return resultMessages.ToArray()

    End Function

    Private Function HandleSessionStatusMessage(ajObj As JObject, rawMessageDateTime As DateTime) As BaseTimingMessage()

        Dim sessionStartTimeSeconds As Double? = Nothing

        If MessageHasRequiredFields(ajObj, "sessionStartTime") Then

            ' A JSON null converts to Nothing. The value is in milliseconds, so 1,000,000 becomes
            ' 1000 seconds.
            Dim sessionStartTimeTicks As Long? = ajObj!sessionStartTime

            If sessionStartTimeTicks.HasValue AndAlso sessionStartTimeTicks > 0 Then

                ' The start time is put on the outgoing SessionInfo only when it differs from the
                ' stored one; otherwise that property stays Nothing.
                If UpdateSessionStartTime(sessionStartTimeTicks.Value / 1000) Then
                    sessionStartTimeSeconds = mySessionStartTime
                End If

            End If

        End If

        Dim finalTime As Integer? = ajObj!finalTime

        ' Lengths of 48 hours (172800 s) or more are ignored, leaving the previous length in
        ' place.
        If finalTime.HasValue AndAlso finalTime.Value < 48 * 3600 Then
            mySessionLength = finalTime.Value
            myInitialSessionLength = finalTime.Value
        End If

        Dim finalLaps As Integer? = ajObj!finalLaps

        If finalLaps.HasValue Then
            myNumberOfLaps = finalLaps.Value
        End If

        Dim elapsedLaps As Integer? = ajObj!elapsedLaps

        Dim elapsedLapNumber As Integer = 0

        If elapsedLaps.HasValue Then
            elapsedLapNumber = elapsedLaps.Value

            ' A race reporting zero elapsed laps counts as having its history received, which lets
            ' flags through below.
            If elapsedLapNumber = 0 AndAlso mySessionType = eSessionType.Race Then
                myHasReceivedReadHistory = True
            End If

        End If

        ' When "elapsedLaps" is missing, remaining laps equal the total lap count.
        myNumberOfRemainingLaps = myNumberOfLaps - elapsedLapNumber

        Dim resultList As New List(Of BaseTimingMessage)

        Dim trackStatus As eTrackStatus = eTrackStatus.Green

        If MessageHasRequiredFields(ajObj, "currentFlag") Then
            ' While history is still expected, the flag is ignored and the status stays Green.
            If myReadHistoryMode = eReadHistory.None OrElse myHasReceivedReadHistory Then
                trackStatus = GetTrackStatusFromTypeString(CStr(ajObj!currentFlag))

                ' A "NONE" flag that maps to SessionComplete on lap 1 also marks history as
                ' received.
                If trackStatus = eTrackStatus.SessionComplete AndAlso ajObj("currentFlag").ToString() = "NONE" AndAlso JsonHelpers.MessageHasRequiredFields(ajObj, "currentLap") AndAlso ajObj("currentLap").ToObject(Of Integer)() = 1 Then
                    myHasReceivedReadHistory = True
                End If

                ' After a finish flag has been seen, any status other than Finished is reported as
                ' Green.
                If myHasReceivedFinishFlag AndAlso trackStatus <> eTrackStatus.Finished Then
                    trackStatus = eTrackStatus.Green
                End If

            End If

        End If

        Dim currentFlagTime As Long? = ajObj("currentFlagTime")

        Dim elapsedSeconds As Double

        Dim currentFlagTimeSeconds As Double = -1

        ' Double.MaxValue marks an unknown start time. Elapsed time stays -1 until both the start
        ' time and the flag time are known.
        If mySessionStartTime = Double.MaxValue OrElse
               currentFlagTime Is Nothing Then
            elapsedSeconds = -1
        Else
            ' The flag time is in milliseconds. With a start of 1000 s and a flag time of
            ' 1,600,000 ms, elapsed time is 600 s.
            currentFlagTimeSeconds = currentFlagTime.Value / 1000
            elapsedSeconds = currentFlagTimeSeconds - mySessionStartTime
        End If

        If MessageHasRequiredFields(ajObj, "stoppedSeconds") Then

            myStoppedSeconds = ajObj!stoppedSeconds

        End If

        ' The length is always rebuilt from the initial length, so repeated messages with the same
        ' stopped time do not add up. For example, 3600 plus 120 gives 3720.
        If myStoppedSeconds > 0 Then
            mySessionLength = myInitialSessionLength + myStoppedSeconds
        End If

        Dim sessionInfo As New SessionInfoMessage(mySessionDbId, mySessionName, mySessionType, Me, rawMessageDateTime, myNumberOfLaps, mySessionLength, Nothing)

        sessionInfo.UTCOffset = myUTCOffset

        sessionInfo.SessionTimeOfDayMode = eSessionTimeOfDayMode.RealTimeOfDay

        sessionInfo.SessionStartTime = sessionStartTimeSeconds

        resultList.Add(sessionInfo)

        ' No heartbeat is sent once the session is complete.
        If trackStatus <> eTrackStatus.SessionComplete Then

            Dim remainingTime As Double

            ' -1 stays -1, positive elapsed time is subtracted from the length, and zero or
            ' negative elapsed time gives the full length. For example, 3720 - 600 = 3120.
            If elapsedSeconds = -1 Then
                remainingTime = -1
            ElseIf elapsedSeconds > 0 Then
                remainingTime = mySessionLength - elapsedSeconds
            Else
                remainingTime = mySessionLength
            End If

            resultList.Add(New HeartbeatMessage(trackStatus, myNumberOfRemainingLaps, remainingTime, elapsedSeconds, currentFlagTimeSeconds))

        End If

        Return resultList.ToArray()

    End Function

#End Region

    ''' <summary>
    ''' Returns True only when the value changes, which is what lets the status handler send the
    ''' start time just once per change.
    ''' </summary>
    Private Function UpdateSessionStartTime(newSessionStartTime As Double) As Boolean

        If newSessionStartTime = mySessionStartTime Then
            Return False
        Else
            mySessionStartTime = newSessionStartTime
            Return True
        End If

    End Function

End Class
