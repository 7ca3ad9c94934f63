' Turns one JSON data message from the timing feed into an array of timing messages. It routes
' each top-level section to its own handler and joins their results in a fixed order: timing
' (session, then analysis, then track limits and live events), raceControl, signalling, weather,
' GPS, telemEvent, attackMode, FiaWEC, tyres and x2 passings. Most sections sit in their own Try
' block, so a failure in one is logged or ignored and the others still run. The method also drives
' a history-replay state kept in class fields. Historical flag messages, plus whatever the lap and
' pit processors add, gather in myHistoricalMessagesCollection and are emitted as one batch sorted
' by session time. Live events that arrive before the history is complete are parked in
' myWaitingLiveObjects and replayed afterwards.
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports Newtonsoft.Json.Linq

Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser, IConfigurableSSLMessageParser

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the string is not valid JSON, so callers must
    ''' handle both cases. A timing:null message, and a timing object whose typed analysis comes out
    ''' empty, return early, so the later sections of those messages are never read.
    ''' </summary>
    Protected Function HandleDataMessage(ByVal aJsonString As String, aMessageReceiveTime As Date) As BaseTimingMessage()
        Dim lResList As New List(Of BaseTimingMessage)
        Dim lParsedObject As JObject
        Dim lTimingTokenObject As JToken

        'Parse the message into a JObject
        Try
            lParsedObject = JObject.Parse(aJsonString)
        Catch ex As Exception
            'This string could not be parsed to JSON even though it should be for this protocol
            Return Nothing
        End Try

        ' An explicit "timing": null is told apart from a missing key: the indexer gives Nothing
        ' for an absent key, but a JValue of type Null for an explicit null.
        lTimingTokenObject = lParsedObject("timing")
        If lTimingTokenObject IsNot Nothing AndAlso lTimingTokenObject.Type = JTokenType.Null Then
            ' The pending flag makes the reset fire once per run of null timings. A second
            ' timing:null before a successful info section just returns an empty array. The flag
            ' is cleared only when the session info handler later returns a result.
            If myResetSessionOnNullTiming = True AndAlso myIsNullTimingResetPending = False Then
                myIsNullTimingResetPending = True
                ' LEAVE is sent before and JOIN after the session name change, so the ResetMessage
                ' added in between is bracketed by them.
                ManageAllLiveMessages("LEAVE")
                myCurrentSessionName = "TO BE RESET"
                lResList.Add(New ResetMessage())
                ManageAllLiveMessages("JOIN")
                logger.InfoExt("{0ED22C60-6069-4DF0-892E-E96EC6565648}", "Reset Session (timing:null received)")
            End If
            ' Returning here skips raceControl, signalling, weather, GPS and every other section
            ' in the same message.
            Return lResList.ToArray()
        End If

        If lTimingTokenObject IsNot Nothing AndAlso TypeOf (lTimingTokenObject) Is JObject Then
            'We have definitely received a timing object
            Dim lTimingMessageObject As JObject = lParsedObject("timing")

            'Get our "session" object
            Try
                ' Each session section below must be a JSON object before its handler sees it; an
                ' absent or non-object section is skipped silently. An exception here abandons the
                ' remaining session sections, but analysis and the later top-level sections still
                ' run.
                If lTimingMessageObject("session") IsNot Nothing AndAlso TypeOf (lTimingMessageObject("session")) Is JObject Then
                    'We have a session object
                    Dim lEntry As JObject = lTimingMessageObject("session")

                    Dim lTokenInfo As Object = lEntry("info")
                    Dim lTokenEntry As Object = lEntry("entry")
                    Dim lTokenTrack As Object = lEntry("track")
                    Dim lTokenStatus As Object = lEntry("status")
                    Dim lTokenFlags As Object = lEntry("flags")
                    Dim lTokenStandings As Object = lEntry("standings")

                    'Handle the "info" message
                    If lTokenInfo IsNot Nothing AndAlso TypeOf (lTokenInfo) Is JObject Then
                        ' Only the info handler receives the arrival time; the entry, track and
                        ' standings handlers get just their JSON object.
                        Dim lRes As BaseTimingMessage() = HandleSessionInfoMessage(lTokenInfo, aMessageReceiveTime)
                        If lRes IsNot Nothing Then
                            ' A successful info section ends the pending null-timing reset, so a
                            ' later timing:null can trigger another reset.
                            myIsNullTimingResetPending = False
                            lResList.AddRange(lRes)
                        End If
                    End If

                    'Handle the "entry" message
                    If lTokenEntry IsNot Nothing AndAlso TypeOf (lTokenEntry) Is JObject Then
                        Dim lRes As BaseTimingMessage() = HandleSessionEntryMessage(lTokenEntry)
                        If lRes IsNot Nothing Then
                            lResList.AddRange(lRes)
                        End If
                    End If

                    'Handle the "track" message
                    If lTokenTrack IsNot Nothing AndAlso TypeOf (lTokenTrack) Is JObject Then
                        Dim lRes As BaseTimingMessage() = HandleTrackMessage(lTokenTrack)
                        If lRes IsNot Nothing Then
                            lResList.AddRange(lRes)
                        End If
                    End If

                    ' Overall standings are read from the sub-object named by
                    ' STANDINGS_TYPE_TO_USE. participantDetails is read from the same overall
                    ' object, and the two are handled independently of each other.
                    If lTokenStandings IsNot Nothing AndAlso TypeOf (lTokenStandings) Is JObject Then
                        'Handle the "standings - overall" message
                        If lTokenStandings("overall") IsNot Nothing AndAlso TypeOf (lTokenStandings("overall")) Is JObject Then
                            Dim lTokenOverallStandings As JObject = lTokenStandings("overall")
                            If lTokenOverallStandings(STANDINGS_TYPE_TO_USE) IsNot Nothing AndAlso TypeOf (lTokenOverallStandings(STANDINGS_TYPE_TO_USE)) Is JObject Then
                                'Set our standings type correctly
                                Dim lOverallCombinedStandings As JObject = lTokenOverallStandings(STANDINGS_TYPE_TO_USE)
                                If lOverallCombinedStandings IsNot Nothing AndAlso TypeOf (lTokenStandings) Is JObject Then
                                    'We have an overall "standings" object
                                    Dim lRes As BaseTimingMessage() = HandleStandingsMessage(lOverallCombinedStandings)
                                    If lRes IsNot Nothing Then
                                        lResList.AddRange(lRes)
                                    End If
                                End If

                            End If
                            'Handle the NEW "standings - overall" message
                            If lTokenOverallStandings("participantDetails") IsNot Nothing AndAlso TypeOf (lTokenOverallStandings("participantDetails")) Is JObject Then
                                Dim lOverallCombinedParticipantDetails As JObject = lTokenOverallStandings("participantDetails")
                                If lOverallCombinedParticipantDetails IsNot Nothing AndAlso TypeOf (lOverallCombinedParticipantDetails) Is JObject Then
                                    'We have an overall "participantDetails" object
                                    Dim lRes As BaseTimingMessage() = HandleParticipantDetailsMessage(lOverallCombinedParticipantDetails)
                                    If lRes IsNot Nothing Then
                                        lResList.AddRange(lRes)
                                    End If
                                End If
                            End If
                        End If

                        'Handle the "standings - byClass" message
                        If lTokenStandings("byClass") IsNot Nothing AndAlso TypeOf (lTokenStandings("byClass")) Is JObject Then
                            Dim lTokenByClassStandings As JObject = lTokenStandings("byClass")
                            ' byClass uses the same STANDINGS_TYPE_TO_USE key as the overall
                            ' standings.
                            If lTokenByClassStandings(STANDINGS_TYPE_TO_USE) IsNot Nothing AndAlso TypeOf (lTokenByClassStandings(STANDINGS_TYPE_TO_USE)) Is JObject Then
                                Dim lCombinedByClassStandings As JObject = lTokenByClassStandings(STANDINGS_TYPE_TO_USE)
                                Dim lRes As BaseTimingMessage() = HandleStandingsByClassMessage(lCombinedByClassStandings)
                                If lRes IsNot Nothing Then
                                    lResList.AddRange(lRes)
                                End If
                            End If
                        End If
                    End If

                    'Handle the "status" message
                    Dim lSessionStatusMessagesList As BaseTimingMessage() = Nothing
                    ' Status messages are computed here but are added only in the Else below.
                    ' While historical flags are being collected, before
                    ' myHasReceivedTimingMessage is set, the status results of that message are
                    ' dropped.
                    If lTokenStatus IsNot Nothing AndAlso TypeOf (lTokenStatus) Is JObject Then
                        lSessionStatusMessagesList = HandleSessionStatusMessage(lTokenStatus, aMessageReceiveTime)
                    End If

                    ' Flags are treated as history only until myHasReceivedTimingMessage turns
                    ' true. Their heartbeats go to the historical collection instead of the result
                    ' list, to be sorted and emitted with the analysis batch.
                    If lTokenFlags IsNot Nothing AndAlso TypeOf (lTokenFlags) Is JObject AndAlso myHasReceivedTimingMessage = False Then
                        'dealing with historical Flag Messages
                        Dim lFlagObjects As Dictionary(Of String, AlKamelFlagObject)
                        ' The flags object is a map from keys to flag records. Null values are
                        ' skipped below, and flags whose type maps to Unknown are ignored.
                        lFlagObjects = lTokenFlags.ToObject(Of Dictionary(Of String, AlKamelFlagObject))

                        For Each iFlag In lFlagObjects.Values

                            If iFlag IsNot Nothing Then

                                Dim lNewTrackStatus As eTrackStatus = GetTrackStatusFromTypeString(iFlag.type)

                                If lNewTrackStatus <> eTrackStatus.Unknown Then

                                    ' Flag time is in milliseconds and becomes seconds.
                                    ' For example, 3,725,000 ms gives 3725 s, and
                                    ' with mySessionStartTime = 3600 the session time is 125 s.
                                    ' The remaining time is then mySessionLength - 125.
                                    Dim lFlagTimeSeconds As Double = iFlag.time / 1000
                                    Dim lSessionTime As Double = lFlagTimeSeconds - mySessionStartTime

                                    Dim lMessageWrapper As New MessageWrapper()
                                    lMessageWrapper.SessionTime = lSessionTime
                                    ' myLastFlagMessageTime ends up holding the session time of
                                    ' the last flag in dictionary iteration order, which need not
                                    ' be the latest in time.
                                    myLastFlagMessageTime = lSessionTime
                                    ' The remaining time is mySessionLength minus the session
                                    ' time, so a flag stamped after the session's length gives a
                                    ' negative remaining time.
                                    lMessageWrapper.Message.Add(New HeartbeatMessage(lNewTrackStatus, myNumberOfRemainingLaps, mySessionLength - lSessionTime, lSessionTime, lFlagTimeSeconds))
                                    myHistoricalMessagesCollection.Add(lMessageWrapper)
                                End If

                            End If

                        Next

                    Else
                        If lSessionStatusMessagesList IsNot Nothing Then
                            lResList.AddRange(lSessionStatusMessagesList)
                        End If
                    End If


                End If
            Catch ex As Exception
                logger.Error(ex, "{DE47BCA3-EB6D-472D-9F2F-1ECFCC4E6F7B}", "Error processing timing.session object")
            End Try

            'Get our "analysis" object
            Try
                If lTimingMessageObject("analysis") IsNot Nothing AndAlso TypeOf (lTimingMessageObject("analysis")) Is JObject Then
                    'We have an analysis object
                    If myHasReceivedReadHistory = False OrElse myReadHistoryMode = eReadHistory.Enhanced Then
                        ' The whole message string is deserialized a second time into typed
                        ' classes, so laps and pits are read through RootAlKamelTimingMessage
                        ' rather than the JObject.
                        Dim RootAlKamelTimingMessageObject As RootAlKamelTimingMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RootAlKamelTimingMessage)(aJsonString)
                        ' When the typed analysis is missing, track limits and live events are
                        ' handled and the method returns at once. That skips the history batch,
                        ' the buffered live objects and every non-timing section of this message.
                        If RootAlKamelTimingMessageObject?.timing?.analysis Is Nothing Then
                            ProcessSessionTrackLimits(lTimingMessageObject, lResList)
                            HandleLiveEvent(lResList, lTimingMessageObject)
                            Return lResList.ToArray()
                        End If

                        'Process laps section
                        If RootAlKamelTimingMessageObject.timing.analysis.laps IsNot Nothing Then

                            ' ========== Process Car Laps Details ==========
                            For Each iKVP As KeyValuePair(Of String, AlKamelCarLapsAnalysisObject) In RootAlKamelTimingMessageObject.timing.analysis.laps.Where(Function(x) x.Value IsNot Nothing)
                                ' Null lap entries are filtered out first; the map key is passed
                                ' with each car's lap object, together with whether history has
                                ' already been read.
                                ProcessLapData(iKVP.Key, iKVP.Value, myHasReceivedReadHistory)
                            Next
                        End If

                        If RootAlKamelTimingMessageObject.timing.analysis.pitIn IsNot Nothing Then

                            ' ========== Process Car Pit In Details ==========
                            For Each iKVP As AlKamelCarPitInsAnalysisObject In RootAlKamelTimingMessageObject.timing.analysis.pitIn.Values.Where(Function(x) x IsNot Nothing)
                                ProcessPitInData(iKVP, myHasReceivedReadHistory)
                            Next
                        End If

                        If RootAlKamelTimingMessageObject.timing.analysis.pitOut IsNot Nothing Then

                            ' ========== Process Car Pit Out Details ==========
                            For Each iKVP As AlKamelCarPitOutsAnalysisObject In RootAlKamelTimingMessageObject.timing.analysis.pitOut.Values.Where(Function(x) x IsNot Nothing)
                                ProcessPitOutData(iKVP, myHasReceivedReadHistory)
                            Next
                        End If

                        ' ========== Debug bulk processing ==========
                        Dim lNumberOfMessages = myHistoricalMessagesCollection.Sum(Function(x) x.Message.Count)
                        ' More than 100 queued messages are framed by Start and Finish bulk
                        ' notifications. For example, 150 messages give Start, the 150 messages,
                        ' then Finish, while exactly 100 give no framing. The count is taken
                        ' before sorting, so it includes flag heartbeats queued above.
                        If lNumberOfMessages > 100 Then
                            lResList.Add(New Messages.BulkProcessingNotificationMessage(Messages.eBulkProcessingType.Start))
                        End If
                        ' If sorting or copying throws, the collection is not cleared, so its
                        ' messages stay queued for the next batch. The Finally still adds Finish
                        ' under the same count test, so every Start is matched.
                        Try
                            ' ========== Sort the message wrapper objects stored in the collection ==========
                            myHistoricalMessagesCollection.Sort(Function(x, y) x.SessionTime.CompareTo(y.SessionTime))

                            ' ========== Dump all historical messages into the output queue ==========
                            lResList.AddRange(myHistoricalMessagesCollection.SelectMany(Function(x) x.Message))
                            ' Max throws on an empty sequence, hence the Count check. With nothing
                            ' queued, myReadHistoryMaxSessionTime keeps its previous value.
                            If myHistoricalMessagesCollection.Count > 0 Then
                                myReadHistoryMaxSessionTime = myHistoricalMessagesCollection.Max(Function(x) x.SessionTime)
                            End If
                            ' ========== Clear the historical message collection ==========
                            myHistoricalMessagesCollection.Clear()
                        Catch ex As Exception
                            logger.Error(ex, "{03CE2CDC-5BCB-41CB-857C-0FC1ABAEF1AB}", "Error sorting historical messages")
                        Finally
                            If lNumberOfMessages > 100 Then
                                lResList.Add(New Messages.BulkProcessingNotificationMessage(Messages.eBulkProcessingType.Finish))
                            End If
                        End Try

                        ' ========== Handle all buffered live updates ==========
                        For Each bufferedLiveObject In myWaitingLiveObjects
                            ' Buffered live objects are replayed after the history batch, so their
                            ' events follow the historical messages in the output.
                            HandleLiveEvent(lResList, bufferedLiveObject)
                        Next
                        myWaitingLiveObjects.Clear()

                        If myHasReceivedReadHistory = False Then
                            ' The history phase ends only when IsFullHistorySnapshot reports a
                            ' complete history. Track-limit objects held in
                            ' myPendingTrackLimitsMessages are then handled and the list emptied,
                            ' so they come after the history batch.
                            Dim lIsHistoryFileDone As Boolean = IsFullHistorySnapshot(lTimingMessageObject, RootAlKamelTimingMessageObject.timing.analysis.laps)

                            If lIsHistoryFileDone = True Then
                                myHasReceivedReadHistory = True

                                For Each lPendingTrackLimitObject In myPendingTrackLimitsMessages

                                    Dim lRes As BaseTimingMessage() = HandleTrackLimitsMessage(lPendingTrackLimitObject)
                                    If lRes IsNot Nothing Then
                                        lResList.AddRange(lRes)
                                    End If

                                Next
                                myPendingTrackLimitsMessages.Clear()
                            End If
                        End If
                    End If

                End If
            Catch ex As Exception
                logger.Error(ex, "{DE47BCA3-EB6D-472D-9F2F-1ECFCC4E6F7B}", "Error processing timing.analysis object")
                'Ignore any errors trying to parse the analysis object, for now
            End Try

            ' Track limits are processed for every timing object, after the session and analysis
            ' results are in the list.
            ProcessSessionTrackLimits(lTimingMessageObject, lResList)


            ' Live events are handled directly when history is not read, when it has already been
            ' read, or in file replay. Otherwise timing objects with liveEvents are kept until the
            ' history has been processed.
            If myReadHistoryMode = eReadHistory.No OrElse myHasReceivedReadHistory = True OrElse myIsFileReplay = True Then
                HandleLiveEvent(lResList, lTimingMessageObject)
            Else
                'The user has ReadHistory set to either Basic or Enhanced. so the run mode is most probably History Replay. However, we are no just receiving the base case
                'so the read mode is still to be set
                If myHasReceivedReadHistory = False Then
                    ' Only timing objects that carry a liveEvents object are buffered. The whole
                    ' timing object is kept, because HandleLiveEvent takes the timing object
                    ' later.
                    If lTimingMessageObject("liveEvents") IsNot Nothing AndAlso TypeOf (lTimingMessageObject("liveEvents")) Is JObject Then
                        myWaitingLiveObjects.Add(lTimingMessageObject)
                    End If
                End If
            End If


        End If

        'Get our raceControl messages
        Try
            ' Assigning to a JObject variable converts at run time, so a raceControl value that is
            ' not an object throws and is logged at Debug level. An exception while handling
            ' messages also skips slowZones.
            Dim lRaceControlObject As JObject = lParsedObject("raceControl")
            If lRaceControlObject IsNot Nothing Then
                Dim lRaceControlMessages As JObject = lRaceControlObject("messages")
                If lRaceControlMessages IsNot Nothing Then
                    Dim lRes As BaseTimingMessage() = HandleRaceControlMessagesObject(lRaceControlMessages)
                    If lRes IsNot Nothing Then
                        lResList.AddRange(lRes)
                    End If
                End If

                Dim lSlowZonesMessage As JObject = lRaceControlObject("slowZones")
                If lSlowZonesMessage IsNot Nothing Then
                    Dim lRes As BaseTimingMessage() = HandleSlowZonesMessage(lSlowZonesMessage)
                    If lRes IsNot Nothing Then
                        lResList.AddRange(lRes)
                    End If
                End If

            End If
        Catch ex As Exception
            logger.Debug(ex, "{31F6632D-FB0F-47B7-846B-F1CEE30B8D40}", "Error processing raceControl object")
            'Ignore flow errors
        End Try

        Try
            ' Signalling is handed over whole; its handler decides which parts to use.
            Dim lSignallingObject As JObject = lParsedObject("signalling")
            If lSignallingObject IsNot Nothing Then
                Dim lRes As BaseTimingMessage() = HandleSignallingMessagesObject(lSignallingObject)
                If lRes IsNot Nothing Then
                    lResList.AddRange(lRes)
                End If
            End If
        Catch ex As Exception
            logger.Debug(ex, "{F92A963E-A804-4D00-8770-0689D75A7334}", "Error processing signalling object")
            'Ignore flow errors
        End Try

        Try
            Dim lWeatherObject As JObject = lParsedObject("weather")
            If lWeatherObject IsNot Nothing Then
                ' In a history mode, the first weather section is read from sessionData with
                ' False. myHasReceivedWeatherMessage is set even when sessionData is missing.
                ' Every later section, and every section when history is off, reads currentData
                ' with True. The test relies on the enum order placing No below the other modes.
                If myReadHistoryMode > eReadHistory.No AndAlso myHasReceivedWeatherMessage = False Then
                    Dim lCurrentWeatherMessages As JObject = lWeatherObject("sessionData")
                    If lCurrentWeatherMessages IsNot Nothing Then
                        Dim lRes As BaseTimingMessage() = HandleWeatherMessagesObject(lCurrentWeatherMessages, False)
                        If lRes IsNot Nothing Then
                            lResList.AddRange(lRes)
                        End If
                    End If
                    myHasReceivedWeatherMessage = True
                Else
                    Dim lCurrentWeatherMessages As JObject = lWeatherObject("currentData")
                    If lCurrentWeatherMessages IsNot Nothing Then
                        Dim lRes As BaseTimingMessage() = HandleWeatherMessagesObject(lCurrentWeatherMessages, True)
                        If lRes IsNot Nothing Then
                            lResList.AddRange(lRes)
                        End If
                    End If
                End If


            End If
        Catch ex As Exception
            logger.Debug(ex, "{E68A4900-B6E6-4A3D-86D1-F13D66C876EF}", "Error processing weather object")
            'Ignore flow errors
        End Try

        Try
            ' The "no" test ignores case, but "both" and the key passed to GetGPSMessages are used
            ' exactly as written. Errors in this block are swallowed without logging.
            If myGPSType.ToLower <> "no" Then
                If myGPSType = "both" Then
                    ' "both" reads the gps section and then the rgps section, so gps results come
                    ' first.
                    lResList.AddRange(GetGPSMessages(lParsedObject, "gps", aMessageReceiveTime))
                    lResList.AddRange(GetGPSMessages(lParsedObject, "rgps", aMessageReceiveTime))
                Else
                    lResList.AddRange(GetGPSMessages(lParsedObject, myGPSType, aMessageReceiveTime))
                End If
            End If
        Catch ex As Exception
            'Ignore flow errors
        End Try

        Try
            ' As with raceControl, a telemEvent or attackMode value that is not an object fails
            ' the implicit conversion and lands in the Catch.
            Dim lTelemEventObject As JObject = lParsedObject("telemEvent")
            If lTelemEventObject IsNot Nothing Then
                Dim lRes As BaseTimingMessage() = HandleTelemEventMessages(lTelemEventObject)
                If lRes IsNot Nothing Then
                    lResList.AddRange(lRes)
                End If
            End If
        Catch ex As Exception
            'Ignore flow errors
        End Try

        Try
            Dim lAttackModeObject As JObject = lParsedObject("attackMode")
            If lAttackModeObject IsNot Nothing Then
                Dim lRes As BaseTimingMessage() = HandleAttackModeMessages(lAttackModeObject)
                If lRes IsNot Nothing Then
                    lResList.AddRange(lRes)
                End If
            End If
        Catch ex As Exception
            'Ignore flow errors
        End Try

        Try
            ' TryCast makes a FiaWEC or tyres value that is not an object give Nothing, so it is
            ' skipped without raising an exception.
            Dim lFiaWECObject As JObject = TryCast(lParsedObject("FiaWEC"), JObject)
            If lFiaWECObject IsNot Nothing Then
                Dim lRes As BaseTimingMessage() = HandleFiaWECMessages(lFiaWECObject)
                If lRes IsNot Nothing Then
                    lResList.AddRange(lRes)
                End If
            End If
        Catch ex As Exception
            'Ignore flow errors
        End Try

        Try
            Dim lTyresObject As JObject = TryCast(lParsedObject("tyres"), JObject)
            If lTyresObject IsNot Nothing Then
                Dim lRes As BaseTimingMessage() = HandleTyresMessages(lTyresObject)
                If lRes IsNot Nothing Then
                    lResList.AddRange(lRes)
                End If
            End If
        Catch ex As Exception
            'Ignore flow errors
        End Try

        'here we check for x2, and x2Internal
        For Each iKey In {"x2", "x2Internal"}

            ' Both x2 and x2Internal are checked in every message, and each one's passing object
            ' is handled separately. A message carrying both yields two sets of results, x2 first.
            ' The Try covers only the passing handler, not the key lookup.
            If lParsedObject(iKey) IsNot Nothing AndAlso TypeOf (lParsedObject(iKey)) Is JObject Then
                Dim lTokenX2Object As JToken = CType(lParsedObject(iKey), JObject).Item("passing")

                Try
                    If lTokenX2Object IsNot Nothing AndAlso TypeOf (lTokenX2Object) Is JObject Then
                        Dim lRes As BaseTimingMessage() = HandleX2Messages(lTokenX2Object)
                        If lRes IsNot Nothing Then
                            lResList.AddRange(lRes)
                        End If
                    End If
                Catch ex As Exception
                    logger.Debug(ex, "{20E03377-426F-4C4F-AA66-2E221E75D0D5}", $"Error processing {iKey}.passing object")
                    'Ignore flow errors
                End Try
            End If
        Next


        ' The array keeps the order in which sections were handled: timing, raceControl,
        ' signalling, weather, GPS, telemEvent, attackMode, FiaWEC, tyres, then x2.
        Return lResList.ToArray()

    End Function

End Class
