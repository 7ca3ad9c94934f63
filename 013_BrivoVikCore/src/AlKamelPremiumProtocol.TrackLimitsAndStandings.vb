' Turns JSON timing messages into timing messages: track-limit warnings with the laps they delete,
' participant lap details, and overall and per-class standings. HandleTrackLimitsMessage
' reconciles each incoming set of indexed warnings against myTrackLimitsByIndex. It emits new
' warnings and newly deleted laps, and it hands warnings that disappeared to
' CancelTrackLimitEntry. That method uses IsLapStillInvalidatedByOtherEntry to undelete only laps
' that no remaining warning still covers. myDictOfInvalidedLaps is shared by the track-limit and
' participant-details handlers. Track-limit messages are buffered in myPendingTrackLimitsMessages
' until read history has arrived, unless the history mode is None.
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Implementation
Imports GalveZa.Core.Definitions.Communication
Imports System.Runtime.InteropServices
Imports BeldeVel.Core.NETStandard.Helpers
Imports Newtonsoft.Json.Linq

Partial Public Class AlKamelPremiumProtocol

    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser
    Implements IConfigurableSSLMessageParser


    ''' <summary>
    ''' Works in passes: parse the properties into TrackLimitWarning records, key the known entries
    ''' by participant and time, detach the entries at the indexes this message names, re-attach or
    ''' create entries, then cancel any detached entry that was not re-attached. The order matters
    ''' because the cancellation check compares the detached list against the map as it stands after
    ''' the re-attach pass.
    ''' </summary>
    Private Function HandleTrackLimitsMessage(ajObj As JObject) As BaseTimingMessage()

        ' Before history has been read, the raw object is only queued and nothing is emitted, so
        ' the shared state is left unchanged.
        If (Not myHasReceivedReadHistory AndAlso myReadHistoryMode <> eReadHistory.None) Then
            myPendingTrackLimitsMessages.Add(ajObj)
            Return {}
        End If


        Dim retMessages = New List(Of BaseTimingMessage)
        Dim props = ajObj.Properties.ToList()
        Dim rawEntries = New List(Of TrackLimitWarning)()

        For idx = 0 To props.Count - 1
            Dim hProp = props(idx)
            Dim hName = hProp.Name

            ' A null value still gets a record so its index is detached below; because it is never
            ' re-attached, its old entry is cancelled unless that entry is stored again under
            ' another index.
            If hProp.Value Is Nothing OrElse hProp.Value.Type = JTokenType.Null Then
                rawEntries.Add(New TrackLimitWarning() With {.Index = hName, .IsNull = True})
            ElseIf GetType(JObject).IsAssignableFrom(hProp.Value.GetType()) Then
                Dim hOldEntry As TrackLimitEntry = Nothing
                ' A delta may carry only some fields, so missing participant and time values fall
                ' back to the entry already stored at the same index.
                Dim hOldFound = myTrackLimitsByIndex.TryGetValue(hName, hOldEntry)

                Dim hParticipant As String
                If JsonHelpers.MessageHasRequiredFields(DirectCast(hProp.Value, JObject), "participant") Then
                    hParticipant = CType(hProp.Value("participant"), String)
                ElseIf hOldFound Then
                    hParticipant = hOldEntry.Participant
                Else
                    ' With no stored entry, the participant is taken from the next later property
                    ' in this message that has one; if there is none, the property is skipped.
                    hParticipant = GetNextParticipantInDelta(props, idx)
                    If String.IsNullOrEmpty(hParticipant) Then Continue For
                End If

                Dim hTime As Long
                If JsonHelpers.MessageHasRequiredFields(DirectCast(hProp.Value, JObject), "time") Then
                    hTime = CType(hProp.Value("time"), Long)
                ElseIf hOldFound Then
                    hTime = hOldEntry.Time
                Else
                    ' Without a time no key can be built, so a property with no time and no stored
                    ' entry is dropped.
                    Continue For
                End If

                ' affectedLaps is used only when it is a JSON object, and a missing
                ' trackLimitsName stays Nothing so it does not overwrite an existing name.
                Dim hLapsJObj = TryCast(hProp.Value("affectedLaps"), JObject)
                Dim hName2 = hProp.Value("trackLimitsName")?.ToString()
                rawEntries.Add(New TrackLimitWarning() With {.Index = hName, .Participant = hParticipant, .Time = hTime, .Name = hName2, .AffectedLaps = hLapsJObj})
            End If
        Next

        'Index any previously known entry by (participant, time) so we can detect updates.
        Dim hExistingByKey = New Dictionary(Of String, TrackLimitEntry)()
        ' The lookup is built before any removal, so an entry detached from its old index can
        ' still be found by key. Where two entries share a key, the later one wins.
        For Each hExisting In myTrackLimitsByIndex.Values
            hExistingByKey(hExisting.Participant & "|" & hExisting.Time.ToString()) = hExisting
        Next


        'Remove the entries named in this message and remember them for the cancellation check below.
        Dim hPromotedEntries = New List(Of TrackLimitEntry)()
        ' Each entry found at a named index is detached. Entries at indexes the message does not
        ' mention stay in the map untouched.
        For Each hEntry In rawEntries
            Dim hOldEntry As TrackLimitEntry = Nothing
            If myTrackLimitsByIndex.TryGetValue(hEntry.Index, hOldEntry) Then
                hPromotedEntries.Add(hOldEntry)
                myTrackLimitsByIndex.Remove(hEntry.Index)
            End If
        Next

        'New entries and corrections get emitted with a unique local index so downstream
        'consumers can target the correct warning for later in-place updates and cancellation
        For Each hEntry In rawEntries
            If hEntry.IsNull Then
                Continue For
            End If

            'Calculate absolute timestamp once per loop iteration
            Dim trackLimitTimeAbsolute As Double = hEntry.Time / 1000.0
            ' Times arrive in milliseconds. For example, a time of 3723456 gives 3723.456 s
            ' absolute, and with mySessionStartTime 3600 the in-session time is 123.456 s.
            Dim trackLimitTimeInSession As Double = trackLimitTimeAbsolute - mySessionStartTime


            'Match by (participant, time) key instead of by hEntry.Index, because the server
            'may reuse indexes between warnings.
            Dim hKey = hEntry.Participant & "|" & hEntry.Time.ToString()

            Dim hFoundEntry As TrackLimitEntry = Nothing
            ' A key such as "12|3723456" that is already known reuses the same entry object, so no
            ' new warning is emitted and its EmittedIndex is kept.
            If hExistingByKey.TryGetValue(hKey, hFoundEntry) Then


                'If the entry was previously tracked AND it's the same one as before, update the name only.
                If hEntry.Name IsNot Nothing Then hFoundEntry.Name = hEntry.Name
            Else
                ' The counter is incremented before use, so each new warning gets the next number
                ' after the last one issued.
                myNextTrackLimitWarningIndex += 1
                hFoundEntry = New TrackLimitEntry() With {.Participant = hEntry.Participant, .Name = If(hEntry.Name, "-"), .Time = hEntry.Time, .EmittedIndex = myNextTrackLimitWarningIndex}
                retMessages.Add(New TrackLimitsWarningMessage(hEntry.Participant, trackLimitTimeInSession, trackLimitTimeAbsolute, hFoundEntry.Name, "TLW", "") With {.Index = hFoundEntry.EmittedIndex, .EmitDeletedLap = True})
            End If
            ' Re-attaching the entry, possibly under a different index than before, is what stops
            ' the cancellation pass from treating it as cancelled.
            myTrackLimitsByIndex(hEntry.Index) = hFoundEntry

            'If affectedLaps exists and is supplied, update it
            If hEntry.AffectedLaps IsNot Nothing Then
                For Each hProp In hEntry.AffectedLaps.Properties()
                    Dim hToken = hProp.Value
                    ' Only integer values count as laps; the property names inside affectedLaps
                    ' are ignored.
                    If hToken IsNot Nothing AndAlso hToken.Type = JTokenType.[Integer] Then
                        Dim hLap = CType(hToken, Integer)
                        ' Add returns False for a lap this entry already holds, so repeated deltas
                        ' do not emit the same DeletedLapMessage twice.
                        If hFoundEntry.AffectedLaps.Add(hLap) Then 'only add and inform if it's not already tracked
                            ' The lap is also recorded per participant in the shared dictionary,
                            ' which the details handler and the cancellation path also update.
                            If Not myDictOfInvalidedLaps.ContainsKey(hEntry.Participant) Then myDictOfInvalidedLaps(hEntry.Participant) = New List(Of Integer)
                            If Not myDictOfInvalidedLaps(hEntry.Participant).Contains(hLap) Then myDictOfInvalidedLaps(hEntry.Participant).Add(hLap)
                            retMessages.Add(New DeletedLapMessage(hEntry.Participant, hLap, Nothing, trackLimitTimeInSession))
                        End If

                    End If
                Next
            End If
        Next


        'Any reported track limit that we knew about before and that now is no longer present
        'actually means it's been cancelled by Al Kamel.
        Dim hStillReported = New HashSet(Of TrackLimitEntry)(myTrackLimitsByIndex.Values)
        ' Only detached entries are checked, so an entry whose index was never mentioned can never
        ' be cancelled here.
        For Each hDel In hPromotedEntries
            If Not hStillReported.Contains(hDel) Then
                CancelTrackLimitEntry(hDel, hDel.EmittedIndex, retMessages)
            End If
        Next

        Return retMessages.ToArray
    End Function

    ''' <summary>
    ''' Emits cancelled DeletedLapMessages for laps that no other warning covers, and then the
    ''' deleting TrackLimitsWarningMessage carrying the original emitted index. It must run after
    ''' the entry has left myTrackLimitsByIndex, or the entry would be found as its own cover.
    ''' </summary>
    Private Sub CancelTrackLimitEntry(entry As TrackLimitEntry, indexInt As Integer, retList As List(Of BaseTimingMessage))
        Dim trackLimitTimeAbsolute As Double = entry.Time / 1000.0
        Dim trackLimitTimeInSession As Double = trackLimitTimeAbsolute - mySessionStartTime
        logger.Info("{3E9B7C12-5A4D-4B8E-9F1C-2D6A8B0E4F73}", $"Cancel track limit {entry.Participant} ({entry.Name}) at time {entry.Time}, revalidating laps [{String.Join(", ", entry.AffectedLaps)}]")

        'Before sending the deleted TLW, revalidate all affected laps: if another still-active Al Kamel entry
        'also covers the same lap, keep the lap deleted. Otherwise, un-mark
        'the lap by sending a cancelled deleted lap.
        For Each hLapAffected In entry.AffectedLaps
            ' Entries cancelled earlier in the same pass are already absent from the map, so they
            ' do not keep each other's laps deleted.
            If Not IsLapStillInvalidatedByOtherEntry(entry, hLapAffected) Then
                If myDictOfInvalidedLaps.ContainsKey(entry.Participant) Then
                    myDictOfInvalidedLaps(entry.Participant).Remove(hLapAffected)
                    ' The participant key is removed once its list is empty, so the dictionary
                    ' holds no empty lists.
                    If myDictOfInvalidedLaps(entry.Participant).Count = 0 Then myDictOfInvalidedLaps.Remove(entry.Participant)
                End If
                ' The in-session time is the cancelled warning's own time, not the time of this
                ' message.
                retList.Add(New DeletedLapMessage(entry.Participant, hLapAffected, Nothing, trackLimitTimeInSession) With {.IsCancelled = True})
            End If
        Next


        retList.Add(New TrackLimitsWarningMessage(entry.Participant, trackLimitTimeInSession, trackLimitTimeAbsolute, entry.Name, "TLW", "") With {.Index = indexInt, .Delete = True, .EmitDeletedLap = True})
    End Sub

    ''' <summary>
    ''' Compares by reference so that another entry with identical content still counts as a
    ''' distinct warning. The participant comparison is ordinal and case-sensitive.
    ''' </summary>
    Private Function IsLapStillInvalidatedByOtherEntry(entryToCancel As TrackLimitEntry, lap As Integer) As Boolean
        For Each hEntry In myTrackLimitsByIndex.Values
            If Not Object.ReferenceEquals(hEntry, entryToCancel) _
               AndAlso String.Equals(hEntry.Participant, entryToCancel.Participant) _
               AndAlso hEntry.AffectedLaps.Contains(lap) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scans only properties after startIndex, in message order, and returns the first participant
    ''' value it finds, or Nothing.
    ''' </summary>
    Private Function GetNextParticipantInDelta(props As List(Of JProperty), startIndex As Integer) As String
        For idx = startIndex + 1 To props.Count - 1
            Dim hVal = props(idx).Value
            If hVal IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(hVal.GetType()) AndAlso JsonHelpers.MessageHasRequiredFields(DirectCast(hVal, JObject), "participant") Then
                Return hVal("participant").ToString()
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Never emits anything; the returned array is always empty. Its only effect is adding each
    ''' participant's current lap to myDictOfInvalidedLaps when currentLapTrackLimits is true.
    ''' Property names are taken as participant ids.
    ''' </summary>
    Private Function HandleParticipantDetailsMessage(ajObj As JObject) As BaseTimingMessage()
        Dim retMessages = New List(Of BaseTimingMessage)
        For Each hProp As JProperty In ajObj.Properties
            Dim participant = hProp.Name
            Dim hVal = hProp.Value
            If hVal IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(hVal.GetType()) AndAlso JsonHelpers.MessageHasRequiredFields(DirectCast(hVal, JObject), "currentLapTrackLimits", "currentLap") Then
                Dim lap As Integer = CType(hVal("currentLap"), Integer)
                ' A null token gives Nothing, which leaves the dictionary untouched, as a false
                ' value does.
                Dim trackLimits As Boolean? = CType(hVal("currentLapTrackLimits"), Boolean?)
                'this can be weird: sometimes you get two consecutive messages with the same 'in-progress' warning.
                'this would lead to sending twice a warning. to avoid this - we add the lap to the dict of invalid of laps
                If trackLimits.HasValue AndAlso trackLimits.Value Then
                    If Not myDictOfInvalidedLaps.ContainsKey(participant) Then myDictOfInvalidedLaps(participant) = New List(Of Integer)
                    If Not myDictOfInvalidedLaps(participant).Contains(lap) Then myDictOfInvalidedLaps(participant).Add(lap)
                End If

            End If
        Next
        Return retMessages.ToArray
    End Function


    ''' <summary>
    ''' Each property name is the overall position, and its value describes the participant holding
    ''' it; values without a participant are skipped.
    ''' </summary>
    Private Function HandleStandingsMessage(ajObj As JObject) As BaseTimingMessage()
        Dim retMessages As New List(Of BaseTimingMessage)
        For Each hProp As JProperty In ajObj.Properties
            Dim hVal As JToken = hProp.Value
            If hVal IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(hVal.GetType) Then
                Dim hObj As JObject = DirectCast(hVal, JObject)
                If JsonHelpers.MessageHasRequiredFields(hObj, "participant") Then
                    Dim participant As String = CType(hObj("participant"), String)
                    ' Integer.Parse assumes the property name is numeric, for example "3" gives
                    ' position 3.
                    Dim pos As Integer = Integer.Parse(hProp.Name)
                    If JsonHelpers.MessageHasRequiredFields(hObj, "status") Then
                        ' A retired participant gets the marker CompetitorMessage in addition to,
                        ' not instead of, its results message below.
                        If CType(hObj("status"), String).ToLower = "retired" Then
                            'we mark it by setting an impossible name + class
                            Dim mes As New CompetitorMessage(participant, participant, 0, 7, "Unknown", "%^&*&^%", "%^&*&^%")
                            retMessages.Add(mes)
                        End If

                    End If

                    Dim bestLap As Double? = Nothing, gapToFirst As Double? = Nothing

                    ' The leader starts with Double.MaxValue as its gap, which an integer
                    ' gapFirstTime replaces.
                    If pos = 1 Then gapToFirst = Double.MaxValue
                    If JsonHelpers.MessageHasRequiredFields(hObj, "lapTime") Then
                        ' For example, a lapTime of 95432 becomes 95.432 s; a null lapTime leaves
                        ' bestLap as Nothing.
                        If hObj("lapTime").Type <> JTokenType.Null Then bestLap = CType(hObj("lapTime"), Long) / 1000
                    End If

                    If JsonHelpers.MessageHasRequiredFields(hObj, "gapFirstTime") Then
                        Dim value As JValue = DirectCast(hObj("gapFirstTime"), JValue)
                        ' A gap of any non-integer type is ignored, which leaves Nothing, or
                        ' Double.MaxValue for position 1.
                        If value.Type = JTokenType.[Integer] Then gapToFirst = CType(value, Long) / 1000
                    End If

                    Dim message = New TimingFeedResultsMessage(participant, pos, Nothing, bestLap, gapToFirst, Nothing)
                    retMessages.Add(message)


                End If


            End If
        Next

        Return retMessages.ToArray
    End Function

    ''' <summary>
    ''' Each top-level property holds one class, whose "standings" object maps the class position to
    ''' its participant. The timing rules are the same as in the overall handler.
    ''' </summary>
    Private Function HandleStandingsByClassMessage(ajObj As JObject) As BaseTimingMessage()
        Dim retMessages As New List(Of BaseTimingMessage)
        For Each hProp As JProperty In ajObj.Properties
            Dim hVal As JToken = hProp.Value
            ' A class without a standings object is skipped entirely.
            If hVal IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(hVal.GetType) AndAlso hVal("standings") IsNot Nothing AndAlso TypeOf hVal("standings") Is JObject Then
                Dim ObjClass As JObject = DirectCast(hVal("standings"), JObject)
                For Each hPropInner As JProperty In ObjClass.Properties()
                    Dim hInner As JToken = hPropInner.Value
                    If hInner IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(hInner.GetType) Then
                        Dim hObj As JObject = DirectCast(hInner, JObject)
                        If JsonHelpers.MessageHasRequiredFields(hObj, "participant") Then
                            Dim participant As String = CType(hObj("participant"), String)
                            ' The position here is the position within the class, taken from the
                            ' inner property name.
                            Dim pos As Integer = Integer.Parse(hPropInner.Name)


                            Dim bestLap As Double? = Nothing, gapToFirst As Double? = Nothing

                            If pos = 1 Then gapToFirst = Double.MaxValue
                            If JsonHelpers.MessageHasRequiredFields(hObj, "lapTime") Then
                                If hObj("lapTime").Type <> JTokenType.Null Then bestLap = CType(hObj("lapTime"), Long) / 1000
                            End If

                            If JsonHelpers.MessageHasRequiredFields(hObj, "gapFirstTime") Then
                                ' As in the overall handler, only an integer gap is cast to Long
                                ' here.
                                If hObj("gapFirstTime").Type = JTokenType.[Integer] Then gapToFirst = CType(hObj("gapFirstTime"), Long) / 1000
                            End If

                            ' The position and gap go into the two slots that the overall handler
                            ' leaves Nothing, and the overall slots are left Nothing here, so the
                            ' two kinds of standing stay apart.
                            Dim message = New TimingFeedResultsMessage(participant, Nothing, pos, bestLap, Nothing, gapToFirst)
                            retMessages.Add(message)
                        End If
                    End If
                Next
            End If
        Next
        Return retMessages.ToArray
    End Function

End Class
