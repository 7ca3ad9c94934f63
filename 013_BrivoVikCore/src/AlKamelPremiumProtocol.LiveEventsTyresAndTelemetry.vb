' Turns pieces of an Al Kamel JSON timing feed into timing messages: recorded lap sections become
' historical message wrappers, live events are split out to one handler per event kind, and tyre,
' attack-mode, energy, extra loop-crossing and power-mode objects are mapped car by car to
' messages. Feed times are milliseconds and are divided by 1000 to get seconds. All of these read
' the shared mySessionStartTime, where Double.MaxValue is treated as not yet known. Each resolves
' feed car keys to FullCarID through myCars. Loop-crossing work also goes through the shared
' myDoubleFeedManager.
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports Newtonsoft.Json.Linq
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports System.Globalization

Partial Public Class AlKamelPremiumProtocol
    Implements IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser, IConfigurableSSLMessageParser, ISocketTSMessageParser

#Region "Fields"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Replays the recorded sections of one lap into myHistoricalMessagesCollection, one wrapper
    ''' per section, each holding a green heartbeat, a sector crossing and the double-feed results
    ''' for the section's entry and exit.
    ''' </summary>
    Private Sub ProcessLapSections(carRecord As AlKamelPremimumCar, lap As AlKamelLapAnalysisObject, hasReceivedReadHistory As Boolean)
        If lap.sections IsNot Nothing Then
            ' Null sections are dropped and the rest are sorted by dayTime, so wrappers are
            ' appended in time order even when the feed's dictionary order differs.
            For Each section In lap.sections.Where(Function(x) x.Value IsNot Nothing).OrderBy(Function(x) x.Value.dayTime)
                Dim sectionName As String = section.Value.name
                Dim sectionTime As Double = section.Value.time / 1000
                ' Example: dayTime 3,600,500 ms with a session start of 3000 s gives 600.5 s of
                ' session time.
                Dim sessionTime As Double = section.Value.dayTime / 1000 - mySessionStartTime

                Dim wrapper As New MessageWrapper() With {.SessionTime = sessionTime}
                ' Remaining time is mySessionLength minus session time; the last argument adds the
                ' start back to give the absolute time of day in seconds.
                wrapper.Message.Add(New HeartbeatMessage(eTrackStatus.Green, myNumberOfRemainingLaps, mySessionLength - sessionTime, sessionTime, sessionTime + mySessionStartTime))
                wrapper.Message.Add(New AdvSectorTimeLineCrossing(carRecord.FullCarID, sectionName, sessionTime + mySessionStartTime, sectionTime, False, sessionTime, True))
                ' The section's entry moment is its end time minus its duration: dayTime 3,600,500
                ' ms and time 30,250 ms put "-IN" at 3570.25 s and "-OUT" at 3600.5 s.
                wrapper.Message.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carRecord.FullCarID, sectionName.ToUpper() & "-IN", mySessionStartTime, section.Value.dayTime / 1000 - sectionTime))
                wrapper.Message.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(carRecord.FullCarID, sectionName.ToUpper() & "-OUT", mySessionStartTime, section.Value.dayTime / 1000))
                myHistoricalMessagesCollection.Add(wrapper)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads each known event kind from liveEvents and appends its messages to retList in this
    ''' order: loop, sector, section, pitIn, pitOut, topSpeed, safetyCar, flag and finally the
    ''' finish line ("fl"), whatever order they appear in the JSON.
    ''' </summary>
    Private Sub HandleLiveEvent(retList As List(Of BaseTimingMessage), timingObject As JObject)
        ' A missing or non-object liveEvents leaves retList untouched and does not set
        ' myHasReceivedTimingMessage.
        If timingObject("liveEvents") IsNot Nothing AndAlso TypeOf timingObject("liveEvents") Is JObject Then
            Dim liveEventsObj As JObject = DirectCast(timingObject("liveEvents"), JObject)

            Dim finishLineObj As Object = liveEventsObj("fl")
            Dim sectorObj As Object = liveEventsObj("sector")
            Dim sectionObj As Object = liveEventsObj("section")
            Dim pitInObj As Object = liveEventsObj("pitIn")
            Dim pitOutObj As Object = liveEventsObj("pitOut")
            Dim topSpeedObj As Object = liveEventsObj("topSpeed")
            Dim safetyCarObj As Object = liveEventsObj("safetyCar")
            Dim flagObj As Object = liveEventsObj("flag")
            Dim loopObj As Object = liveEventsObj("loop")

            ' Each kind has its own Try, so an exception in one handler is logged at debug level
            ' and skipped while the other kinds are still processed; messages a failing handler
            ' would have returned are lost.
            Try
                If loopObj IsNot Nothing AndAlso TypeOf loopObj Is JObject Then
                    Dim loopMessages As BaseTimingMessage() = HandleLoopMessage(DirectCast(loopObj, JObject))
                    If loopMessages IsNot Nothing Then
                        retList.AddRange(loopMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{394E86EC-93D0-413E-B81E-FC9AB549F901}", "Error processing liveEvents.loop object")
            End Try

            Try
                If sectorObj IsNot Nothing AndAlso TypeOf sectorObj Is JObject Then
                    Dim sectorMessages As BaseTimingMessage() = HandleSectorMessage(DirectCast(sectorObj, JObject))
                    If sectorMessages IsNot Nothing Then
                        retList.AddRange(sectorMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{B02CBA56-E226-4BD2-A4A7-5238D2E4ED97}", "Error processing liveEvents.sector object")
            End Try

            Try
                If sectionObj IsNot Nothing AndAlso TypeOf sectionObj Is JObject Then
                    Dim sectionMessages As BaseTimingMessage() = HandleSectionMessage(DirectCast(sectionObj, JObject))
                    If sectionMessages IsNot Nothing Then
                        retList.AddRange(sectionMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{B2924714-473B-4C7F-BB14-56F16756784C}", "Error processing liveEvents.section object")
            End Try

            Try
                If pitInObj IsNot Nothing AndAlso TypeOf pitInObj Is JObject Then
                    Dim pitInMessages As BaseTimingMessage() = HandlePitInMessage(DirectCast(pitInObj, JObject))
                    If pitInMessages IsNot Nothing Then
                        retList.AddRange(pitInMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{442B3741-9D2D-4D60-8F80-87F5A8BB8E57}", "Error processing liveEvents.pitIn object")
            End Try

            Try
                If pitOutObj IsNot Nothing AndAlso TypeOf pitOutObj Is JObject Then
                    Dim pitOutMessages As BaseTimingMessage() = HandlePitOutMessage(DirectCast(pitOutObj, JObject))
                    If pitOutMessages IsNot Nothing Then
                        retList.AddRange(pitOutMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{1147A368-B14C-4259-9DD5-D8C278FC511B}", "Error processing liveEvents.pitOut object")
            End Try

            Try
                If topSpeedObj IsNot Nothing AndAlso TypeOf topSpeedObj Is JObject Then
                    Dim topSpeedMessages As BaseTimingMessage() = HandleTopSpeedMessages(DirectCast(topSpeedObj, JObject))
                    If topSpeedMessages IsNot Nothing Then
                        retList.AddRange(topSpeedMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{2E998AB0-7E9B-4253-93B3-89AB6CFBAC60}", "Error processing liveEvents.topSpeed object")
            End Try

            Try
                If safetyCarObj IsNot Nothing AndAlso TypeOf safetyCarObj Is JObject Then
                    Dim safetyCarMessages As BaseTimingMessage() = HandleSafetyCarMessages(DirectCast(safetyCarObj, JObject))
                    If safetyCarMessages IsNot Nothing Then
                        retList.AddRange(safetyCarMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{21E43A71-276E-4530-9CE0-0F31D8E469B0}", "Error processing liveEvents.safetyCar object")
            End Try

            Try
                If flagObj IsNot Nothing AndAlso TypeOf flagObj Is JObject Then
                    Dim flagMessages As BaseTimingMessage() = HandleFlagMessages(DirectCast(flagObj, JObject))
                    If flagMessages IsNot Nothing Then
                        retList.AddRange(flagMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{8921447A-2B0E-4004-85BF-93046E61B5E4}", "Error processing liveEvents.flag object")
            End Try

            Try
                ' The finish line is handled last, after every other event of the same payload has
                ' been added.
                If finishLineObj IsNot Nothing AndAlso TypeOf finishLineObj Is JObject Then
                    Dim finishLineMessages As BaseTimingMessage() = HandleFinishLineMessage(DirectCast(finishLineObj, JObject))
                    If finishLineMessages IsNot Nothing Then
                        retList.AddRange(finishLineMessages)
                    End If
                End If
            Catch ex As Exception
                logger.Debug(ex, "{A0B85700-FF3A-4CE8-9B58-ED48D380D030}", "Error processing liveEvents.fl object")
            End Try

            ' Set whenever liveEvents is an object, even if no handler produced a message or every
            ' handler failed.
            myHasReceivedTimingMessage = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the messages from the GPS object stored under gpsType, or an empty array when that
    ''' property is absent; it never returns Nothing. A present but non-object value makes
    ''' DirectCast throw.
    ''' </summary>
    Private Function GetGPSMessages(jObj As JObject, gpsType As String, aMessageReceiveTime As DateTime) As BaseTimingMessage()
        Dim gpsObj As JObject = DirectCast(jObj(gpsType), JObject)
        Dim retList As New List(Of BaseTimingMessage)

        If gpsObj IsNot Nothing Then
            Dim gpsMessages As BaseTimingMessage() = HandleGpsObject(gpsObj, aMessageReceiveTime, gpsType)
            If gpsMessages IsNot Nothing Then
                retList.AddRange(gpsMessages)
            End If
        End If

        Return retList.ToArray()
    End Function

    ''' <summary>
    ''' Reads session.data, a map from feed car key to four tyre objects, and builds one
    ''' StintTyresMessage per car. Returns Nothing when session or data is missing, otherwise an
    ''' array that may be empty.
    ''' </summary>
    Private Function HandleTyresMessages(ajObj As JObject) As BaseTimingMessage()
        Dim sessionObj As JObject = TryCast(ajObj("session"), JObject)
        If sessionObj Is Nothing Then Return Nothing

        Dim dataObj As JObject = TryCast(sessionObj("data"), JObject)
        If dataObj Is Nothing Then Return Nothing

        Dim retList As New List(Of BaseTimingMessage)

        For Each carProperty As JProperty In dataObj.Properties()
            Dim carId As String = carProperty.Name
            ' Unknown cars keep the raw feed key as their ID.
            Dim car As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carId)
            If car IsNot Nothing Then
                carId = car.FullCarID
            End If

            Dim tyresObj As JObject = TryCast(carProperty.Value, JObject)
            If tyresObj IsNot Nothing Then
                Dim frontLeft As StintTyre = ParseAlKamelTyre(tyresObj("frontLeft"))
                Dim frontRight As StintTyre = ParseAlKamelTyre(tyresObj("frontRight"))
                Dim rearLeft As StintTyre = ParseAlKamelTyre(tyresObj("rearLeft"))
                Dim rearRight As StintTyre = ParseAlKamelTyre(tyresObj("rearRight"))

                ' A car gets a message only if at least one corner parsed; corners that did not
                ' parse are filled with a default StintTyre so the set always has four entries.
                If frontLeft IsNot Nothing OrElse frontRight IsNot Nothing OrElse rearLeft IsNot Nothing OrElse rearRight IsNot Nothing Then
                    Dim tyreSet As New StintTyreSet(If(frontLeft, New StintTyre()), If(frontRight, New StintTyre()), If(rearLeft, New StintTyre()), If(rearRight, New StintTyre()))
                    retList.Add(New StintTyresMessage(carId, tyreSet))
                End If
            End If
        Next

        Return retList.ToArray()
    End Function

    ''' <summary>
    ''' Returns Nothing unless the token is an object with a non-empty specification. A missing id
    ''' becomes an empty string, and a missing or non-integer laps becomes 0.
    ''' </summary>
    Private Function ParseAlKamelTyre(tyreToken As JToken) As StintTyre
        Dim tyreObj As JObject = TryCast(tyreToken, JObject)
        If tyreObj Is Nothing Then Return Nothing

        Dim specificationToken As JToken = tyreObj("specification")
        If specificationToken Is Nothing Then Return Nothing

        Dim specification As String = specificationToken.ToString()
        If String.IsNullOrEmpty(specification) Then Return Nothing

        Dim tyreId As String = ""
        Dim idToken As JToken = tyreObj("id")
        If idToken IsNot Nothing Then
            tyreId = idToken.ToString()
        End If

        Dim laps As Integer = 0
        Dim lapsToken As JToken = tyreObj("laps")
        If lapsToken IsNot Nothing Then
            Integer.TryParse(lapsToken.ToString(), laps)
        End If

        ' The third argument is True exactly when laps is 0: laps "12" gives 12 and False, while
        ' laps "abc" gives 0 and True.
        Return New StintTyre(tyreId, specification, laps = 0, laps)
    End Function

    ''' <summary>
    ''' Each property is a feed car key whose object must contain the STANDINGS_TYPE_TO_USE field;
    ''' its value is read as a Boolean and becomes an AttackModeMessage.
    ''' </summary>
    Private Function HandleAttackModeMessages(ajObj As JObject) As BaseTimingMessage()
        Dim retList As New List(Of BaseTimingMessage)

        For Each carProperty As JProperty In ajObj.Properties()
            If carProperty.Value IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(carProperty.Value.GetType()) AndAlso JsonHelpers.MessageHasRequiredFields(DirectCast(carProperty.Value, JObject), New String() {STANDINGS_TYPE_TO_USE}) Then
                Dim carId As String = carProperty.Name
                Dim car As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carId)
                If car IsNot Nothing Then
                    carId = car.FullCarID
                End If

                ' DirectCast to JValue throws if the field holds an object or array, and that
                ' exception goes to the caller because this loop has no Try.
                Dim activeValue As JValue = DirectCast(DirectCast(carProperty.Value, JObject)(STANDINGS_TYPE_TO_USE), JValue)
                Dim isActive As Boolean
                ' Boolean.TryParse accepts "True" or "false" in any letter case; other text such
                ' as "1" is skipped without a message.
                If activeValue IsNot Nothing AndAlso Boolean.TryParse(activeValue.ToString(), isActive) Then
                    retList.Add(New AttackModeMessage(carId, isActive))
                End If
            End If
        Next

        Return retList.ToArray()
    End Function

    ''' <summary>
    ''' Collects each car's telemetry energyTank value into one BulkCarGpsPointMessage. Returns
    ''' Nothing when telemetry is missing, the session start is unknown or no car had a usable
    ''' value.
    ''' </summary>
    Private Function HandleFiaWECMessages(ajObj As JObject) As BaseTimingMessage()
        Dim telemetryObj As JObject = TryCast(ajObj("telemetry"), JObject)
        If telemetryObj Is Nothing Then Return Nothing

        If mySessionStartTime = Double.MaxValue Then Return Nothing

        Dim gpsPoints As New List(Of CarGpsPoint)

        For Each carProperty As JProperty In telemetryObj.Properties()
            Dim carObj As JObject = TryCast(carProperty.Value, JObject)
            If carObj IsNot Nothing Then
                Dim energyToken As JToken = carObj("energyTank")
                If energyToken IsNot Nothing Then
                    Dim energyRemaining As Double = 0
                    ' Parsed with the invariant culture and NumberStyles.Any, so "1,234.5" reads
                    ' as 1234.5; values below zero are dropped.
                    If Double.TryParse(energyToken.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, energyRemaining) AndAlso Not energyRemaining < 0 Then
                        Dim carId As String = carProperty.Name
                        Dim car As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carId)
                        If car IsNot Nothing Then
                            carId = car.FullCarID
                        End If

                        Dim additionalData As New Dictionary(Of String, Double?)
                        additionalData("EnergyRemaining") = energyRemaining
                        ' The point carries zero coordinates, the "rgps" source and Valid status;
                        ' only its extra data, under the key "EnergyRemaining", holds the reading.
                        gpsPoints.Add(New CarGpsPoint(carId, 0, 0, -1, False, False, False, "rgps", eGpsPointValidity.Valid, additionalData))
                    End If
                End If
            End If
        Next

        If gpsPoints.Count = 0 Then Return Nothing

        ' Stamped with the local DateTime.Now at parse time rather than any time from the feed.
        Return New BaseTimingMessage() {New BulkCarGpsPointMessage(DateTime.Now, gpsPoints)}
    End Function

    ''' <summary>
    ''' Handles one crossing of a loop outside the known track loops. It needs dayTime, loop and
    ''' participant. It returns Nothing when a field is missing, liveData is false or the session
    ''' start is unknown, and returns an empty array for loops listed in myTrackLoops.
    ''' </summary>
    Private Function HandleX2Messages(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, New String() {"dayTime", "loop", "participant"}) Then Return Nothing

        Dim liveDataToken As JToken = ajObj("liveData")
        ' A missing liveData counts as live; only an explicit false stops processing.
        If liveDataToken IsNot Nothing AndAlso Not CBool(liveDataToken) Then Return Nothing

        If mySessionStartTime = Double.MaxValue Then Return Nothing

        Dim retList As New List(Of BaseTimingMessage)
        ' Example: dayTime 3,725,400 ms gives 3725.4 s, and with a session start of 3600 s the
        ' session time is 125.4 s.
        Dim dayTime As Double = CLng(ajObj("dayTime")) / 1000
        Dim sessionTime As Double = dayTime - mySessionStartTime

        Dim loopName As String = CStr(ajObj("loop"))
        If myTrackLoops.Any(Function(x) x.Name = loopName) Then
            Return retList.ToArray()
        End If

        Dim carId As String = CStr(ajObj("participant"))
        Dim car As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carId)
        If car IsNot Nothing Then
            carId = car.FullCarID
        End If

        ' The double-feed manager is called before the pit check, so it sees the crossing even
        ' when the messages are then suppressed.
        Dim doubleFeedMessages As BaseTimingMessage() = myDoubleFeedManager.ProcessExternalLoopCrossing(carId, loopName, mySessionStartTime, dayTime)

        If Not ShouldBlockLoopCrossingInPits(car) Then
            retList.Add(New LoopCrossingMessage(carId, loopName, dayTime, sessionTime, False))

            ' A green heartbeat is placed ahead of the double-feed messages only when the manager
            ' returned any.
            If doubleFeedMessages.Any() Then
                Dim heartbeat As New HeartbeatMessage(eTrackStatus.Green, myNumberOfRemainingLaps, mySessionLength - sessionTime, sessionTime, dayTime)
                retList.Add(heartbeat)
                retList.AddRange(doubleFeedMessages)
            End If
        End If

        Return retList.ToArray()
    End Function

    ''' <summary>
    ''' Turns each car's powerMode reading into a KilowattMessage; a car object must contain both
    ''' powerMode and dayTime.
    ''' </summary>
    Private Function HandleTelemEventMessages(ajObj As JObject) As BaseTimingMessage()
        Dim retList As New List(Of BaseTimingMessage)

        For Each carProperty As JProperty In ajObj.Properties()
            If carProperty.Value IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(carProperty.Value.GetType()) AndAlso JsonHelpers.MessageHasRequiredFields(DirectCast(carProperty.Value, JObject), New String() {"powerMode", "dayTime"}) Then
                Dim carId As String = carProperty.Name
                Dim car As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carId)
                If car IsNot Nothing Then
                    carId = car.FullCarID
                End If

                Dim dayTime As Double = CLng(DirectCast(carProperty.Value, JObject)("dayTime")) / 1000
                Dim sessionTime As Double
                ' Unlike the other handlers, an unknown session start does not drop the message;
                ' session time is sent as -1 instead.
                If mySessionStartTime = Double.MaxValue Then
                    sessionTime = -1
                Else
                    sessionTime = dayTime - mySessionStartTime
                End If

                Dim powerModeValue As JValue = DirectCast(DirectCast(carProperty.Value, JObject)("powerMode"), JValue)
                Dim powerMode As Integer
                ' Only integer text is accepted, so "2.5" or an empty value produces no message
                ' for that car.
                If powerModeValue IsNot Nothing AndAlso Integer.TryParse(powerModeValue.ToString(), powerMode) Then
                    retList.Add(New KilowattMessage(carId, sessionTime, dayTime, powerMode))
                End If
            End If
        Next

        Return retList.ToArray()
    End Function

#End Region

End Class
