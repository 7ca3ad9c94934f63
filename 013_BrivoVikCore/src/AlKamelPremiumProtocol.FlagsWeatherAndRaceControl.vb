' Turns JSON timing-feed objects for flags, GPS positions, race-control text, slow zones,
' signalling lights, weather, top speeds and safety-car events into arrays of BaseTimingMessage.
' Handlers that read a dayTime divide it by 1000. When a session start is known
' (mySessionStartTime is not Double.MaxValue), they also turn it into a session time. The handlers
' share class state: the last flag, race-control and weather times gate or deduplicate output,
' each car's last GPS point drives speed estimation, and flags record what has been seen. Several
' handlers return Nothing rather than an empty array when required fields or the session start are
' missing, so callers must handle both.
Imports System.Globalization
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser, IConfigurableSSLMessageParser

#Region "Store variables"

#End Region

#Region "Handle messages objects"


    ''' <summary>
    ''' Turns one flag object into at most one HeartbeatMessage. It returns Nothing when dayTime or
    ''' type is missing, or when the flag is tied to a sector or section. It returns an empty array
    ''' for unrecognised types.
    ''' </summary>
    Private Function HandleFlagMessages(ajObj As JObject) As BaseTimingMessage()
        If MessageHasRequiredFields(ajObj, {"dayTime", "type"}) = False Then Return Nothing
        Dim aReturnList = New List(Of BaseTimingMessage)

        Dim aAllDayTime = ajObj("dayTime")
        ' Example: dayTime 3600500 gives 3600.5; with mySessionStartTime 3000 the session time is
        ' 600.5.
        Dim aMessageDayTime = CType(aAllDayTime, Long) / 1000.0
        Dim aSessionTime As Double
        ' Double.MaxValue marks an unknown session start; flags then carry session time -1,
        ' whereas race control and weather use 0.
        If mySessionStartTime = Double.MaxValue Then
            aSessionTime = -1
        Else
            aSessionTime = aMessageDayTime - mySessionStartTime
        End If


        Dim sector = ajObj.Item("sector")
        Dim section = ajObj.Item("section")

        ' Local sector or section flags are not reported as track-wide status here, so the whole
        ' message is dropped. The session time computed above is discarded with it.
        If sector IsNot Nothing OrElse section IsNot Nothing Then Return Nothing

        Dim trackStatus = GetTrackStatusFromTypeString(CType(ajObj("type"), String))
        ' ClearAllSectorsFromCars is the fallback for unknown type strings. Such messages neither
        ' update state nor emit a heartbeat.
        If trackStatus <> eTrackStatus.ClearAllSectorsFromCars Then
            ' HandleRaceControlMessagesObject compares against this time before adding a
            ' prepare-for-FCY heartbeat.
            myLastFlagMessageTime = aSessionTime
            ' Only a FINISH flag sets this to True, and any later recognised flag resets it to
            ' False.
            myHasReceivedFinishFlag = trackStatus = eTrackStatus.EveryoneMustCompleteATimeTrialLap

            ' The remaining time is mySessionLength minus session time. Example: length 3600 and
            ' session time 600.5 give 2999.5.
            aReturnList.Add(New HeartbeatMessage(trackStatus, -1, mySessionLength - aSessionTime, aSessionTime, aMessageDayTime))
        End If

        ' This latches True only once: a green flag whose day time exactly equals the known
        ' session start.
        If myHasReceivedReadHistory = False AndAlso trackStatus = eTrackStatus.CodeOneGreenFlagClear AndAlso mySessionStartTime <> Double.MaxValue AndAlso aMessageDayTime = mySessionStartTime Then
            myHasReceivedReadHistory = True
        End If

        Return aReturnList.ToArray()
    End Function

    ''' <summary>
    ''' Maps the feed's flag type string to a track status. It is Overridable so derived protocols
    ''' can remap strings. Unmatched strings, including Nothing, fall to ClearAllSectorsFromCars,
    ''' which HandleFlagMessages treats as ignore.
    ''' </summary>
    Protected Overridable Function GetTrackStatusFromTypeString(typeString As String) As eTrackStatus
        Select Case typeString
            Case "GREEN" : Return eTrackStatus.CodeOneGreenFlagClear
            Case "YELLOW" : Return eTrackStatus.CodeOneGreenFlagClear
            Case "RED" : Return eTrackStatus.CodeTwoRedFlagStoppedSession
            Case "FULL_YELLOW" : Return eTrackStatus.CodeSevenFullYellowFlagNoOvertaking
            Case "VIRTUAL_SAFETY_CAR" : Return eTrackStatus.CodeEightVirtualSafetyCar
            Case "CODE_60" : Return eTrackStatus.CodeElevenCodeSixty
            Case "SAFETY_CAR" : Return eTrackStatus.CodeOneSafetyCarDeployed
            Case "FINISH" : Return eTrackStatus.EveryoneMustCompleteATimeTrialLap
            Case Else : Return eTrackStatus.ClearAllSectorsFromCars
        End Select
    End Function

    ''' <summary>
    ''' Case-insensitive substring test on race-control text. Any text without the phrase, or
    ''' Nothing, yields CodeFiveCoolDownLapInProgress, which the caller treats as no match.
    ''' </summary>
    Private Function GetPrepareForFCYStatus(aMessageText As String, aSessionTime As Double) As eTrackStatus
        If aMessageText IsNot Nothing AndAlso aMessageText.ToLower.Contains("prepare for fcy at") Then Return eTrackStatus.CodeNinePrepareForFCY
        Return eTrackStatus.CodeFiveCoolDownLapInProgress
    End Function


    ''' <summary>
    ''' Each property of ajObj is a car ID mapped to an object with lat and lon. Safety-car points
    ''' are emitted one by one at once. Other cars' points are collected, given an estimated speed
    ''' and returned as one message, or as one bulk message when there are several.
    ''' </summary>
    Private Function HandleGpsObject(ajObj As JObject, aMessageReceiveTime As Date, aGPSType As String) As BaseTimingMessage()
        Dim aReturnList = New List(Of BaseTimingMessage)

        Dim myBulkCarGpsPointMessages = New List(Of CarGpsPointMessage)
        For Each aToken In ajObj.Properties()
            ' Skips properties whose value is not a JSON object or lacks lat or lon.
            If aToken.Value IsNot Nothing AndAlso GetType(JObject).IsAssignableFrom(aToken.Value.GetType) AndAlso
                JsonHelpers.MessageHasRequiredFields(CType(aToken.Value, JObject), {"lat", "lon"}) Then
                Dim aLatJSON = CType(CType(aToken.Value, JObject)("lat"), JValue)
                Dim aLonJSON = CType(CType(aToken.Value, JObject)("lon"), JValue)
                Dim aStatusJSON = CType(CType(aToken.Value, JObject)("status"), JValue)

                ' Points whose lat or lon text equals this fixed value are dropped before parsing.
                If aLatJSON.ToString = "123456" OrElse aLonJSON.ToString = "123456" Then Continue For
                Dim aLat As Integer = 0
                Dim aLon As Integer = 0
                Dim aStatus = 0
                If aStatusJSON IsNot Nothing Then Integer.TryParse(aStatusJSON.ToString, aStatus)
                ' Both coordinates must parse as integers; otherwise the point is skipped
                ' silently.
                If aLatJSON IsNot Nothing AndAlso aLonJSON IsNot Nothing AndAlso Integer.TryParse(aLatJSON.ToString, aLat) AndAlso Integer.TryParse(aLonJSON.ToString, aLon) Then
                    ' Coordinates arrive as integers scaled by one million. Example: 48123456
                    ' becomes 48.123456.
                    Dim aX As Double = aLat / 1000000.0
                    Dim aY As Double = aLon / 1000000.0
                    Dim aCarID = aToken.Name

                    ' Only IDs matching a known car's FullCarID get speed estimation and
                    ' last-point tracking; unknown IDs still produce points.
                    Dim aCar = myCars.FirstOrDefault(Function(arg) arg.FullCarID = aCarID)
                    If aCar IsNot Nothing Then aCarID = aCar.FullCarID

                    Dim aSafetyCar = False
                    aSafetyCar = True

                    ' Any ID containing "sc", in any case, is treated as a safety car. It bypasses
                    ' speed estimation and bulking and is returned directly with both flags set.
                    If aCarID.ToLower.Contains("sc") Then
                        aReturnList.Add(New CarGpsPointMessage(aMessageReceiveTime, aCarID, aX, aY, -1, True, True, aGPSType))
                    Else
                        Dim aNewGPSPoint = New CarGpsPointMessage(aMessageReceiveTime, aCarID, aX, aY, -1, aSafetyCar, False, aGPSType)

                        If aCar IsNot Nothing Then
                            If aNewGPSPoint Is Nothing Then
                                aCar.LastGpsPointMessage = Nothing
                            ElseIf aCar.LastGpsPointMessage Is Nothing Then
                                aCar.LastGpsPointMessage = aNewGPSPoint
                            Else
                                Dim aPreviousGPSPoint = aCar.LastGpsPointMessage
                                Dim aDistance = GpsPointHelpers.GetDistanceBetweenTwoPoints(aPreviousGPSPoint.Latitude, aPreviousGPSPoint.Longitude, aNewGPSPoint.Latitude, aNewGPSPoint.Longitude)
                                ' Speed is the distance from the car's previous point divided by
                                ' 0.1. Example: distance 5 gives 50.
                                Dim aSpeed = aDistance / 0.1
                                ' The estimate is kept only if it is above 0 and below 95. When
                                ' the previous point had a speed, the estimate must also be within
                                ' a factor of 1.85 of it. Example: previous speed 40 allows about
                                ' 21.6 to 74, so 50 is kept.
                                If aSpeed > 0 AndAlso aSpeed < 95 Then
                                    If aPreviousGPSPoint.Speed <= 0 OrElse (aSpeed <= aPreviousGPSPoint.Speed * 1.85 AndAlso aSpeed >= aPreviousGPSPoint.Speed * 1 / 1.85) Then
                                        aNewGPSPoint.Speed = aSpeed
                                    End If
                                End If

                                ' The stored point is replaced even when its speed was rejected.
                                ' The next estimate then compares against a point whose Speed may
                                ' be unset.
                                aCar.LastGpsPointMessage = aNewGPSPoint
                            End If
                        End If

                        myBulkCarGpsPointMessages.Add(aNewGPSPoint)
                    End If
                End If
            End If
        Next

        ' One collected point is returned as-is; two or more are copied field by field into
        ' CarGpsPoint entries of a single BulkCarGpsPointMessage sharing the receive time.
        If myBulkCarGpsPointMessages.Any Then
            If myBulkCarGpsPointMessages.Count = 1 Then
                aReturnList.Add(myBulkCarGpsPointMessages.First)
            Else
                Dim aCarGpsPoints = New List(Of Implementation.Messages.CarGpsPoint)
                For Each aMessage In myBulkCarGpsPointMessages
                    aCarGpsPoints.Add(
                        New Implementation.Messages.CarGpsPoint(aMessage.CarID, aMessage.Latitude, aMessage.Longitude, aMessage.Speed, aMessage.StorePointInDatabase,
                                                                aMessage.LinkToLap, aMessage.IsSafetyCar, aMessage.GPSType, aMessage.OtherData))
                Next
                aReturnList.Add(New Implementation.Messages.BulkCarGpsPointMessage(aMessageReceiveTime, aCarGpsPoints))
            End If
        End If

        Return aReturnList.ToArray()
    End Function

    ''' <summary>
    ''' Each property of ajObj holds one race-control message with dayTime and text. New messages
    ''' emit a GeneralRaceControlMessage plus any derived sector statuses and heartbeats.
    ''' </summary>
    Private Function HandleRaceControlMessagesObject(ajObj As JObject) As BaseTimingMessage()
        Dim aReturnList = New List(Of BaseTimingMessage)

        For Each aToken In ajObj.Properties()
            If aToken.Value IsNot Nothing AndAlso TypeOf (aToken.Value) Is JObject Then
                Dim aMessageObject = CType(aToken.Value, JObject)
                If aMessageObject IsNot Nothing AndAlso MessageHasRequiredFields(aMessageObject, {"dayTime", "text"}) Then
                    Dim aAllDayTime = aMessageObject.Item("dayTime")
                    Dim aMessageDayTime = CType(aAllDayTime, Long) / 1000.0
                    Dim aSessionTime As Double
                    If mySessionStartTime = Double.MaxValue Then
                        aSessionTime = 0
                    Else
                        aSessionTime = aMessageDayTime - mySessionStartTime
                    End If

                    Dim aRaceControlText = CType(aMessageObject("text"), String)
                    ' A message counts as new only if its day time is strictly later than the last
                    ' one and its text differs from the last text. A repeated text at a later time
                    ' is therefore suppressed.
                    If (aMessageDayTime > myLastRaceControlMessageTime AndAlso aRaceControlText <> myLastRaceContolMessage) Then
                        ' The day time is reduced modulo 86400. Example: 90000 becomes 3600.
                        aReturnList.Add(New GeneralRaceControlMessage(aRaceControlText, aSessionTime, aMessageDayTime Mod 86400))

                        ' Sector-level statuses are derived from the text by the standard
                        ' protocol's shared parser.
                        Dim aTrackStatusMessages = AlKamelStandardProtocol.GetTrackSectorStatusMessagesFromAlKamelRaceControlMessage(aRaceControlText, aSessionTime)
                        aReturnList.AddRange(aTrackStatusMessages)

                        Dim aPrepareForFCYStatus = GetPrepareForFCYStatus(aRaceControlText, aSessionTime)
                        If aPrepareForFCYStatus = eTrackStatus.CodeNinePrepareForFCY Then
                            'Add a track status change message if the previous status wasn't flag
                            If myLastFlagMessageTime < aSessionTime Then
                                If aSessionTime > myReadHistoryMaxSessionTime Then aReturnList.Add(New HeartbeatMessage(eTrackStatus.CodeNinePrepareForFCY, -1, -1, aSessionTime, aMessageDayTime))
                            End If

                        End If

                        ' The dedupe state is updated only for accepted messages, so rejected
                        ' repeats do not move the reference time.
                        myLastRaceContolMessage = aRaceControlText
                        myLastRaceControlMessageTime = aMessageDayTime

                        ' Text beginning with "green flag", in any case, also emits a green track
                        ' status, independent of the flag feed.
                        If aRaceControlText.ToLower.StartsWith("green flag") Then
                            aReturnList.Add(New HeartbeatMessage(eTrackStatus.CodeOneGreenFlagClear, -1, -1, aSessionTime, aMessageDayTime))
                        End If

                    End If
                End If
            End If
        Next
        Return aReturnList.ToArray()
    End Function

    ''' <summary>
    ''' Each property name is a slow-zone number, and its object holds a boolean state under the key
    ''' STANDINGS_TYPE_TO_USE. Example: property "3" with state true yields sector "SZ3" set to
    ''' SlowZone; false yields CodeOneGreenFlagClear.
    ''' </summary>
    Private Function HandleSlowZonesMessage(ajObj As JObject) As BaseTimingMessage()
        Dim aReturnList = New List(Of BaseTimingMessage)
        For Each aToken In ajObj.Properties()
            Dim aMessageObject = TryCast(aToken.Value, JObject)

            If aMessageObject IsNot Nothing Then
                Dim aSZStateToken = aMessageObject(STANDINGS_TYPE_TO_USE)
                Dim aSZNumber As Integer
                Dim aSZStatus As Boolean

                ' Entries are skipped when the name is not an integer, the state token is missing
                ' or its text is not a boolean.
                If aSZStateToken IsNot Nothing AndAlso Integer.TryParse(aToken.Name, aSZNumber) AndAlso Boolean.TryParse(aSZStateToken.ToString, aSZStatus) Then
                    Dim aSZStatusCode = If(aSZStatus = True, eTrackStatus.SlowZone, eTrackStatus.CodeOneGreenFlagClear)
                    aReturnList.Add(New TrackSectorStatusMessage("SZ" & aSZNumber.ToString, aSZStatusCode, -1.0))
                End If
            End If
        Next
        Return aReturnList.ToArray()
    End Function

    ''' <summary>
    ''' Each property name, lowercased, is a light position, and its integer status becomes a
    ''' SignallingMessage. Entries without a parseable status are skipped.
    ''' </summary>
    Private Function HandleSignallingMessagesObject(signallingObj As JObject) As BaseTimingMessage()
        Dim aReturnList = New List(Of BaseTimingMessage)

        For Each aToken In signallingObj.Properties()
            Dim aMessageObject = TryCast(aToken.Value, JObject)
            If aMessageObject Is Nothing Then Continue For

            If MessageHasRequiredFields(aMessageObject, {"status"}) Then
                Dim aStatus As Integer
                If Integer.TryParse(aMessageObject.Item("status").ToString, aStatus) Then
                    ' The integer is cast directly, so values not named in ePitLightStatus pass
                    ' through unchanged.
                    Dim aMessageStatus = CType(aStatus, ePitLightStatus)
                    Dim aTLPosition = aToken.Name.ToLower
                    aReturnList.Add(New SignallingMessage(aTLPosition, aMessageStatus))
                End If
            End If
        Next

        Return aReturnList.ToArray
    End Function

    ''' <summary>
    ''' Accepts either nested weather objects per property or a flat object that itself holds
    ''' dayTime. Output is limited to readings later than the last processed one. aSendHeartbeat
    ''' adds a heartbeat after each reading.
    ''' </summary>
    Private Function HandleWeatherMessagesObject(ajObj As JObject, aSendHeartbeat As Boolean) As BaseTimingMessage()
        Dim aReturnList = New List(Of BaseTimingMessage)

        For Each aToken In ajObj.Properties()
            If aToken.Value Is Nothing OrElse (Not TypeOf aToken.Value Is JObject AndAlso MessageHasRequiredFields(ajObj, {"dayTime"}) = False) Then Continue For

            Dim aWeatherObj As JObject
            ' In the flat case every non-object property selects ajObj again. Only the first pass
            ' is kept, because the later passes carry the same day time and fail the
            ' strictly-later check.
            If TypeOf (aToken.Value) Is JObject Then
                aWeatherObj = CType(aToken.Value, JObject)
            ElseIf MessageHasRequiredFields(ajObj, {"dayTime"}) Then
                aWeatherObj = ajObj
            End If

            If aWeatherObj Is Nothing OrElse MessageHasRequiredFields(aWeatherObj, {"dayTime"}) = False Then Continue For

            Dim aAllDayTime = aWeatherObj.Item("dayTime")
            Dim aMessageDayTime = CType(aAllDayTime, Long) / 1000.0
            Dim aSessionTime As Double
            If mySessionStartTime = Double.MaxValue Then
                aSessionTime = 0
            Else
                aSessionTime = aMessageDayTime - mySessionStartTime
            End If

            ' Day times equal to or earlier than myLastWeatherMessageTime are ignored, which drops
            ' replays and duplicates.
            If (aMessageDayTime > myLastWeatherMessageTime) Then
                Dim aWindSpeed As Double?
                Dim aWindDirection As Double?
                Dim aAirTemp As Double?
                Dim aPressure As Double?
                Dim aHumidity As Double?
                Dim aTrackTemp As Double?


                Dim aParsedValue As Double
                ' Fields are parsed with the invariant culture, so "12.5" reads the same on any
                ' machine. A missing or unparseable field stays null instead of failing the
                ' message.
                If Double.TryParse(CType(aWeatherObj("windSpeed"), String), NumberStyles.Any, CultureInfo.InvariantCulture, aParsedValue) Then aWindSpeed = aParsedValue
                If Double.TryParse(CType(aWeatherObj("windDirection"), String), NumberStyles.Any, CultureInfo.InvariantCulture, aParsedValue) Then aWindDirection = aParsedValue

                If Double.TryParse(CType(aWeatherObj("ambientTemperature"), String), NumberStyles.Any, CultureInfo.InvariantCulture, aParsedValue) Then aAirTemp = aParsedValue

                If Double.TryParse(CType(aWeatherObj("pressure"), String), NumberStyles.Any, CultureInfo.InvariantCulture, aParsedValue) Then aPressure = aParsedValue
                If Double.TryParse(CType(aWeatherObj("humidity"), String), NumberStyles.Any, CultureInfo.InvariantCulture, aParsedValue) Then aHumidity = aParsedValue

                If Double.TryParse(CType(aWeatherObj("trackTemperature"), String), NumberStyles.Any, CultureInfo.InvariantCulture, aParsedValue) Then aTrackTemp = aParsedValue

                ' Pressure is divided by 10 before sending. Example: 10132 becomes 1013.2. A
                ' missing pressure stays null.
                aReturnList.Add(New WeatherTSMessage(aSessionTime, aMessageDayTime, aWindSpeed, aWindDirection, aAirTemp, If(aPressure.HasValue, aPressure.GetValueOrDefault / 10.0, CType(Nothing, Double?)), aHumidity, aTrackTemp, Nothing))

                myLastWeatherMessageTime = aMessageDayTime
                If aSendHeartbeat Then aReturnList.Add(New HeartbeatMessage(eTrackStatus.CodeFiveCoolDownLapInProgress, myNumberOfRemainingLaps, -1#, -1#, aMessageDayTime))
            End If
        Next

        Return aReturnList.ToArray()
    End Function

    ''' <summary>
    ''' Turns one top-speed reading into a Speed1 loop crossing, any crossings from the double-feed
    ''' manager, a heartbeat and a speed-trap crossing. It returns Nothing without the required
    ''' fields or a known session start.
    ''' </summary>
    Private Function HandleTopSpeedMessages(ajObj As JObject) As BaseTimingMessage()
        If MessageHasRequiredFields(ajObj, {"dayTime", "speed", "participant"}) = False Then Return Nothing
        If mySessionStartTime = Double.MaxValue Then Return Nothing

        Dim aReturnList = New List(Of BaseTimingMessage)()

        Dim aDayTime = CType(ajObj("dayTime"), Long) / 1000.0
        Dim aSessionTime = aDayTime - mySessionStartTime
        Dim aSpeed = CType(ajObj("speed"), Double)
        ' The raw speed is scaled by TopSpeedConversionFactor before it is put in the speed-trap
        ' message.
        aSpeed *= TopSpeedConversionFactor
        Dim aCar = CType(ajObj("participant"), String)

        ' A participant matching a known car keeps that car's FullCarID; unknown participants pass
        ' through unchanged.
        Dim aFoundCar = myCars.FirstOrDefault(Function(arg) arg.FullCarID = aCar)
        If aFoundCar IsNot Nothing Then aCar = aFoundCar.FullCarID

        Dim aHeartbeatMessage = New HeartbeatMessage(eTrackStatus.CodeFiveCoolDownLapInProgress, myNumberOfRemainingLaps, mySessionLength - aSessionTime, aSessionTime, aDayTime)
        Dim aSpeedTrapMessage = New SpeedTrapCrossingMessage(aCar, "Speed1", aSpeed, -1, -1, aSessionTime, True)

        aReturnList.Add(New LoopCrossingMessage(aCar, "Speed1", aDayTime, aSessionTime, False))

        ' The Speed1 crossing is linked with the speed trap, so we need copy over the loop crossing as well.
        aReturnList.AddRange(myDoubleFeedManager.ProcessExternalLoopCrossing(aCar, "Speed1", mySessionStartTime, aDayTime))

        aReturnList.Add(aHeartbeatMessage)
        aReturnList.Add(aSpeedTrapMessage)

        Return aReturnList.ToArray()
    End Function


    ''' <summary>
    ''' Converts safety-car events into SafetyCarMessage and loop-crossing messages by event type.
    ''' It returns Nothing without the required fields or a known session start, and an empty array
    ''' for unknown types.
    ''' </summary>
    Private Function HandleSafetyCarMessages(ajObj As JObject) As BaseTimingMessage()
        If MessageHasRequiredFields(ajObj, {"dayTime", "safetyCarId", "type"}) = False Then Return Nothing
        If mySessionStartTime = Double.MaxValue Then Return Nothing

        Dim aReturnList As New List(Of BaseTimingMessage)

        Dim aDayTime = CType(ajObj("dayTime"), Long) / 1000.0
        Dim aSessionTime = aDayTime - mySessionStartTime
        Dim aSafetyCarId = CType(ajObj("safetyCarId"), String)
        Dim aType = CType(ajObj("type"), String)


        Select Case aType
            Case "SECTOR"
                Dim aSector = CType(ajObj("sector"), String)

                ' Sector and finish-line events are reported only when micro-sectors are not used
                ' as main sectors. In that mode sector passes come from LOOP events instead.
                If myUseMicroSectorsAsMainSectors = False Then
                    Dim aSCMessage As New SafetyCarMessage(aSafetyCarId, aSector, aSessionTime, aDayTime, False, False, myIsLeMans)
                    aReturnList.Add(aSCMessage)
                End If

            Case "FL"
                If myUseMicroSectorsAsMainSectors = False Then
                    ' A finish-line pass is reported as sector "3".
                    Dim aSCMessage As New SafetyCarMessage(aSafetyCarId, "3", aSessionTime, aDayTime, False, False, myIsLeMans)
                    aReturnList.Add(aSCMessage)
                End If

            Case "PIT_IN"
                ' A pit entry is always reported, with an empty sector and both boolean flags set.
                Dim aSCMessage As New SafetyCarMessage(aSafetyCarId, "", aSessionTime, aDayTime, True, True, myIsLeMans)
                aReturnList.Add(aSCMessage)

            Case "LOOP"
                ' The loop index is resolved through myLoopIndexNameDictionary. Unknown indexes or
                ' empty names produce nothing.
                Dim aLoopIndex As Integer = CType(ajObj("loop"), Integer)

                Dim aLoopName As String = ""
                If myLoopIndexNameDictionary.ContainsKey(aLoopIndex) Then
                    aLoopName = myLoopIndexNameDictionary(aLoopIndex)

                    If String.IsNullOrEmpty(aLoopName) = False Then
                        If myUseMicroSectorsAsMainSectors Then

                            ' In micro-sector mode, each micro-sector definition triggered by this
                            ' loop yields a safety-car message at that sector's end line.
                            Dim aSectorMessagesToGenerate = myListOfMicroSectorDefinitions.Where(Function(arg) arg.Loop1Triggers(aLoopName))
                            For Each aMicroSectorDefinition In aSectorMessagesToGenerate
                                aReturnList.Add(New SafetyCarMessage(aSafetyCarId, aMicroSectorDefinition.SectorEndLine, aSessionTime, aDayTime, False, False, myIsLeMans))
                            Next
                        End If

                        ' A named loop always also yields a loop crossing for the safety car,
                        ' whichever sector mode is active.
                        Dim aLoopCrossing = New LoopCrossingMessage(aSafetyCarId, aLoopName, aDayTime, aSessionTime, False)
                        aReturnList.Add(aLoopCrossing)
                    End If
                End If

        End Select

        Return aReturnList.ToArray()
    End Function



#End Region

End Class
