' Converts JSON text frames from a live timing websocket feed, or from a replayed database stream,
' into timing messages. Each frame is parsed into a JObject and dispatched on its "type" field to
' a handler. The handler's messages are followed by a RawTextMessage that carries the original
' text. Until a session ("S") frame has been accepted, other frame types yield only that raw text,
' and a session frame with a new name resets all per-session state. Handlers share the last known
' session time: lap, sector and flag frames update it, while pit, speed and race-control frames
' stamp it onto their output.
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports System.Globalization
Imports BeldeVel.Core.NETStandard.Web
Imports BrivoVik.Core.Database
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json.Linq

<TsMessageParser("{327A4958-B6F0-4200-8DD1-A65D825F575F}", "RaceNow! Websocket", "1.0.0")>
Public Class RaceNowMessageParser

	Implements IWebSocketMessageParser
	Implements IDatabaseReplayTSMessageParser
	Implements ITextReplayTsMessageParser

	Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
	Private Shared PROTOCOL_ID As Guid = Guid.Parse("{327A4958-B6F0-4200-8DD1-A65D825F575F}")

	Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements IWebSocketMessageParser.SendDataToServer

	Protected _feedManager As BaseDoubleFeedManager = New BaseDoubleFeedManager

	''' <summary>
	''' Last known session time from LapTimeStrings conversion; zero until a lap, sector or flag
	''' frame supplies one, and flag frames emit nothing while it is zero.
	''' </summary>
	Private _sessionTime As Double

	''' <summary>
	''' Defaults to 3 and can be overridden by the "number of sectors" option; it picks which
	''' SECn_TIME field a lap frame reads as the final sector and shapes the default track.
	''' </summary>
	Private _numberOfSectors As Integer = 3

	Private _language As Language = Language.English

	''' <summary>
	''' Gate checked in ProcessWebSocketData; set only after a session frame with a usable
	''' description is processed.
	''' </summary>
	Private _isSessionDefined As Boolean
	''' <summary>
	''' Not cleared by ResetSessionVariables, so resending the current session name is ignored
	''' instead of resetting.
	''' </summary>
	Private _currentSessionName As String

	''' <summary>
	''' Keyed by car number so scoreboard rows emit a competitor message once per session and a
	''' driver message once per new driver name.
	''' </summary>
	Private _listOfCars As New Dictionary(Of String, Car)

	Private myCategoryAlias As CategoryAlias

	''' <summary>
	''' Holds the previous race-control text so consecutive repeats are dropped.
	''' </summary>
	Private _lastRaceControlMessage As String
	''' <summary>
	''' True only for RACE_TYPE "R"; decides whether TIME_LAP and "togo" are read as laps or as
	''' time.
	''' </summary>
	Private _isLapLimited As Boolean
	Private _numberOfLaps As Integer
	''' <summary>
	''' Session length in seconds, derived from TIME_LAP minutes for sessions that are not lap
	''' limited.
	''' </summary>
	Private _sessionLength As Integer

	' telemetry messages get sent from the L message/I message in that order.
	Private _pitInFromLMessage As HashSet(Of String) = New HashSet(Of String)
	Private _pitInFromIMessage As HashSet(Of String) = New HashSet(Of String)


	''' <summary>
	''' Suffix for language-specific field names: "J" for Japanese, otherwise "E", so drivers are
	''' read from DRIVER_J or DRIVER_E.
	''' </summary>
	Public ReadOnly Property LanguageLetter
		Get
			Return If(_language = Language.Japanese, "J", "E")

		End Get
	End Property


	''' <summary>
	''' Option keys are matched case-insensitively; a sector count that is not an integer keeps the
	''' default of 3, and any language value other than "jp" or "japanese" selects English.
	''' </summary>
	Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
		myCategoryAlias = New CategoryAlias()
		If aConnectionOptions IsNot Nothing Then
			For Each kvp In aConnectionOptions.AdditionalConnectionInformation
				If kvp.Key Is Nothing Then
					Continue For
				End If
				Select Case kvp.Key.ToLower
					Case "number of sectors"
						Dim sectorCount As Integer = 0
						If Integer.TryParse(kvp.Value, sectorCount) Then
							_numberOfSectors = sectorCount
						End If
					Case "language"
						Select Case kvp.Value.ToLower
							Case "jp", "japanese"
								_language = Language.Japanese
							Case Else
								_language = Language.English
						End Select
				End Select
			Next
		End If
		' Runs even when no options were given, after the option loop has been skipped.
		_feedManager.Initialize(aConnectionOptions, 1)
	End Sub

	Public Sub HandleSocketConnectionMade() Implements IWebSocketMessageParser.HandleSocketConnectionMade
	End Sub

	Public Sub HandleSocketConnectionEnded() Implements IWebSocketMessageParser.HandleSocketConnectionEnded
	End Sub

	''' <summary>
	''' Returns every message built for one frame; invalid JSON, a missing "type" or an empty "type"
	''' returns an empty array without the raw text message.
	''' </summary>
	Public Function ProcessWebSocketData(aWebSocketData As String) As GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage() Implements IWebSocketMessageParser.ProcessWebSocketData
		Dim toReturn As New List(Of BaseTimingMessage)
		Dim jsonObj As JObject

		Try
			jsonObj = JObject.Parse(aWebSocketData)
		Catch ex As Exception
			logger.Error(ex, "{299DA436-C41B-43A0-AD21-9164E82DCBD8}", "Error parsing JSON string: " & aWebSocketData)
			Return toReturn.ToArray
		End Try

		If Not MessageHasRequiredFields(jsonObj, "type") Then
			Return toReturn.ToArray
		End If

		Dim messageType As String
		messageType = CStr(jsonObj("type"))
		If String.IsNullOrEmpty(messageType) Then
			Return toReturn.ToArray
		End If

		' Before a session is defined, the type is replaced with an empty string that matches no
		' case, so an "L" frame arriving before any "S" frame yields only the raw text message.
		Select Case If(_isSessionDefined OrElse messageType = "S", messageType, String.Empty)
			Case "S"
				' session info message
				toReturn.AddRange(ProcessSessionJsonObject(jsonObj))
			Case "F" ' flag object
				toReturn.AddRange(ProcessFlagJsonObject(jsonObj))
			Case "D" ' driver roster
				toReturn.AddRange(ProcessDriverJsonObject(jsonObj))
			Case "K" ' speed info
				toReturn.AddRange(ProcessSpeedJsonObject(jsonObj))
			Case "0" ' scoreboard object
				toReturn.AddRange(ProcessScoreboardTableMessage(jsonObj))
			Case "1" ' Sector 1 time
				toReturn.AddRange(ProcessSectorJsonObject(jsonObj, 1))
			Case "2" ' Sector 2
				toReturn.AddRange(ProcessSectorJsonObject(jsonObj, 2))
			Case "3" ' Sector 3
				toReturn.AddRange(ProcessSectorJsonObject(jsonObj, 3))
			Case "L" ' Lap message
				toReturn.AddRange(ProcessLapJsonObject(jsonObj))
			Case "I" ' Pit In
				toReturn.AddRange(ProcessPitInJsonObject(jsonObj))
			Case "O" ' Pit Out
				toReturn.AddRange(ProcessPitOutJsonObject(jsonObj))
			Case "T" ' Race Director Messages
				toReturn.AddRange(ProcessRaceDirectionMessages(jsonObj))

		End Select

		' Added for any frame that passed parsing and the type checks, including unknown types and
		' frames whose handler returned nothing.
		toReturn.Add(New RawTextMessage(aWebSocketData))

		Return toReturn.ToArray
	End Function

	Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTsMessageParser.ParseFile
		Return Nothing
	End Function

	Public Function GetInitializationMessages() As BaseTimingMessage() Implements ITextReplayTsMessageParser.GetInitializationMessages
		Return Nothing
	End Function

	''' <summary>
	''' Returns the index of the first lap crossing, sector crossing with positive session time, or
	''' speed-trap crossing, or the list count if there is none. For example, event, session info,
	''' heartbeat, then a sector crossing at 12.5 gives 3. An exception ends the scan at the index
	''' reached so far.
	''' </summary>
	Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTsMessageParser.FastForwardToBeginningOfSession
		Dim lastMessage As Integer = 0
		Try
			While lastMessage < completeMessageList.Count AndAlso Not TypeOf completeMessageList(lastMessage) Is BasicTimeCrossingMessage AndAlso (Not TypeOf completeMessageList(lastMessage) Is AdvSectorTimeLineCrossing OrElse Not DirectCast(completeMessageList(lastMessage), AdvSectorTimeLineCrossing).SessionTime > 0) AndAlso Not TypeOf completeMessageList(lastMessage) Is SpeedTrapCrossingMessage
				lastMessage += 1
			End While
		Catch ex As Exception

		End Try
		Return lastMessage
	End Function

	''' <summary>
	''' Database replay goes through the same path as live frames, so the session gate and duplicate
	''' suppression apply identically; socketID is not used.
	''' </summary>
	Public Function ProcessDatabaseStream(streamData As String, socketID As String) As GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
		Return ProcessWebSocketData(streamData)
	End Function

	''' <summary>
	''' Configuration (sector count, language) and the current session name survive the reset; it
	''' runs only when a session frame brings a new name.
	''' </summary>
	Private Sub ResetSessionVariables()
		_listOfCars.Clear()
		_sessionTime = 0
		_isSessionDefined = False
		_lastRaceControlMessage = ""
		_isLapLimited = False
		_numberOfLaps = 0
		_sessionLength = 0
		_pitInFromLMessage.Clear()
		_pitInFromIMessage.Clear()
	End Sub

	''' <summary>
	''' Requires the final-sector field named from _numberOfSectors (SEC3_TIME by default); a
	''' non-integer LAPS drops the frame. It emits an optional pit in, then the final-sector
	''' crossing, lap crossing, results update and green heartbeat, all stamped with TOTAL_TIME.
	''' </summary>
	Private Function ProcessLapJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "CARNO", "LAPS", "TOTAL_TIME", "LAST_TIME", $"SEC{_numberOfSectors}_TIME") Then
			Return toReturn
		End If

		Dim jObjCarNumber As String = CStr(ajObj("CARNO"))
		Dim currentSectorTime As String = CStr(ajObj($"SEC{_numberOfSectors}_TIME"))

		Dim lapCount As Integer = -1
		If Not Integer.TryParse(CStr(ajObj("LAPS")), lapCount) Then
			Return toReturn
		End If

		Dim lastLapTime As String = CStr(ajObj("LAST_TIME"))
		Dim sessionTimeTimeString As String = CStr(ajObj("TOTAL_TIME"))

		Dim convertedCurrentSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(currentSectorTime, CultureInfo.InvariantCulture)
		Dim convertedLastLapTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lastLapTime, CultureInfo.InvariantCulture)
		Dim convertedSessionTime As Double = LapTimeStrings.ConvertTimeStringToDouble(sessionTimeTimeString, CultureInfo.InvariantCulture)
		' Remove returning True means a pit-in frame already reported this stop, so its entry is
		' consumed and no second pit in is made. For example, pit-in frame for car 7 then a lap
		' frame with STATUS "P" gives one pit in; the reverse order is handled in
		' ProcessPitInJsonObject.
		If MessageHasRequiredFields(ajObj, "STATUS") AndAlso ajObj("STATUS").ToString = "P" AndAlso Not _pitInFromIMessage.Remove(jObjCarNumber) Then
			' If there is a status, we are a pit in message. So add pit in to queue
			' If the car is not in the pit out fromm the I message but is in the pit on the LAPS message generate a pit in
			toReturn.Add(New PitInMessage(jObjCarNumber, convertedSessionTime, convertedSessionTime))
			_pitInFromLMessage.Add(jObjCarNumber)
		End If
		' Matters only for laps without STATUS "P": it clears a leftover pit-in entry so it cannot
		' suppress the pit in of a later stop.
		_pitInFromIMessage.Remove(jObjCarNumber)

		'Create sector time
		Dim sectorTimeMessage = New AdvSectorTimeLineCrossing(jObjCarNumber, CStr(_numberOfSectors), convertedSessionTime, convertedCurrentSectorTime, True, convertedSessionTime, True)

		'////////////////////////////////////////////////////////
		'Create lap time message
		Dim lapTimeMessage As New BasicTimeCrossingMessage(jObjCarNumber, convertedLastLapTime, convertedSessionTime, False, False)

		Dim resultMessage As New LaptimeResultsUpdateMessage(jObjCarNumber, lapCount, convertedLastLapTime, -1, -1, convertedSessionTime)

		toReturn.Add(sectorTimeMessage)
		toReturn.Add(lapTimeMessage)
		toReturn.Add(resultMessage)

		toReturn.Add(New HeartbeatMessage(eTrackStatus.GREEN, Integer.MaxValue, -1, convertedSessionTime, convertedSessionTime))
		' Updated after the messages are built, though they already use this frame's TOTAL_TIME;
		' later pit, speed and race-control frames are stamped with it.
		_sessionTime = convertedSessionTime

		Return toReturn
	End Function

	''' <summary>
	''' Pit-in frames carry no time read here, so the last known session time stamps the message; if
	''' a lap frame already produced this pit in, its entry is consumed and nothing is emitted.
	''' </summary>
	Private Function ProcessPitInJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "CARNO") Then
			Return toReturn
		End If

		Dim jObjCarNumber As String = CStr(ajObj("CARNO"))
		If _pitInFromLMessage.Remove(jObjCarNumber) Then
			' This car is in the pit and has already generated a pit in from the L Message
			Return toReturn
		End If
		toReturn.Add(New PitInMessage(jObjCarNumber, _sessionTime, _sessionTime))
		_pitInFromIMessage.Add(jObjCarNumber)

		Return toReturn
	End Function

	''' <summary>
	''' Clearing both sets ends the stop, so the next pit entry from either source produces a fresh
	''' pit in.
	''' </summary>
	Private Function ProcessPitOutJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "CARNO") Then
			Return toReturn
		End If

		Dim jObjCarNumber As String = CStr(ajObj("CARNO"))

		_pitInFromLMessage.Remove(jObjCarNumber)
		_pitInFromIMessage.Remove(jObjCarNumber)

		Dim pitOutMessage = New PitOutMessage(jObjCarNumber, _sessionTime, -1, _sessionTime)
		toReturn.Add(pitOutMessage)

		Return toReturn
	End Function

	''' <summary>
	''' Empty text or a repeat of the immediately previous text is dropped; the sequence A, A, B, A
	''' emits A, B, A.
	''' </summary>
	Private Function ProcessRaceDirectionMessages(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "msg") Then
			Return toReturn
		End If

		Dim rcMessage As String = CStr(ajObj("msg"))
		If rcMessage = "" OrElse rcMessage = _lastRaceControlMessage Then
			Return toReturn
		End If
		_lastRaceControlMessage = rcMessage

		toReturn.Add(New GeneralRaceControlMessage(rcMessage, _sessionTime, _sessionTime))
		toReturn.AddRange(GetTrackStatusMessagesFromRaceControlMessage(rcMessage, _sessionTime))

		Return toReturn
	End Function

	''' <summary>
	''' Only the exact text "full course yellow", ignoring case and surrounding spaces, yields a
	''' YELLOW_FCY heartbeat; any other text yields nothing.
	''' </summary>
	Private Function GetTrackStatusMessagesFromRaceControlMessage(aRaceControl As String, aSessionTime As Double) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)

		If aRaceControl.Trim.ToLower = "full course yellow" Then
			toReturn.Add(New HeartbeatMessage(eTrackStatus.YELLOW_FCY, -1, -1, aSessionTime, -1))
		End If

		Return toReturn
	End Function
	''' <summary>
	''' The sector number comes from the dispatcher (1 to 3) regardless of _numberOfSectors. A
	''' nonzero SECn_SEQ advances the session time; a zero or unparsable one keeps the previous time
	''' for the message.
	''' </summary>
	Private Function ProcessSectorJsonObject(ajObj As JObject, aSectorID As Integer) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "CARNO", $"SEC{aSectorID}_SEQ", $"SEC{aSectorID}_TIME") Then
			Return toReturn
		End If

		Dim jObjCarNumber As String = CStr(ajObj("CARNO"))
		Dim currentSectorTime As String = CStr(ajObj($"SEC{aSectorID}_TIME"))
		Dim passTimeString As String = CStr(ajObj($"SEC{aSectorID}_SEQ"))

		Dim convertedCurrentSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(currentSectorTime, CultureInfo.InvariantCulture)
		Dim convertedPassTime As Double = LapTimeStrings.ConvertTimeStringToDouble(passTimeString, CultureInfo.InvariantCulture)
		If convertedPassTime <> 0 Then
			_sessionTime = convertedPassTime
		End If

		'Create sector time
		Dim sectorTimeMessage = New AdvSectorTimeLineCrossing(jObjCarNumber, CStr(aSectorID), _sessionTime, convertedCurrentSectorTime, False, _sessionTime, (aSectorID <> 1))

		toReturn.Add(sectorTimeMessage)
		Return toReturn

	End Function

	''' <summary>
	''' A SPEED value that does not parse as a number yields no message; the trap name "Speed1"
	''' matches the trap declared in CreateDefaultSectorTrack.
	''' </summary>
	Private Function ProcessSpeedJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "CARNO", "SPEED") Then
			Return toReturn
		End If

		Dim jObjCarNumber As String = CStr(ajObj("CARNO"))

		Dim speed As Double = -1
		If Double.TryParse(CStr(ajObj("SPEED")), speed) Then
			toReturn.Add(New SpeedTrapCrossingMessage(jObjCarNumber, "Speed1", speed, -1, -1, _sessionTime, True))
		End If

		Return toReturn

	End Function

	''' <summary>
	''' The name is the language-specific description, prefixed by CATEGORY when present: CATEGORY
	''' "GT" and DESCR_E "Race" give "GT - Race". A missing or empty description returns nothing and
	''' leaves the session undefined.
	''' </summary>
	Private Function ProcessSessionJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)

		Dim sessionRaceGroup As String = ""
		If MessageHasRequiredFields(ajObj, "CATEGORY") Then
			sessionRaceGroup = CStr(ajObj("CATEGORY"))
		End If

		If Not MessageHasRequiredFields(ajObj, $"DESCR_{LanguageLetter}") Then
			Return toReturn
		End If
		Dim sessionName As String = CStr(ajObj($"DESCR_{LanguageLetter}"))
		If String.IsNullOrEmpty(sessionName) Then
			Return toReturn
		End If

		If Not String.IsNullOrEmpty(sessionRaceGroup) Then
			sessionName = $"{sessionRaceGroup} - {sessionName}"
		End If

		If _currentSessionName = sessionName Then
			Return toReturn
		End If

		' Otherwise session name changed so reset everything
		ResetSessionVariables()

		_currentSessionName = sessionName
		toReturn.Add(New EventMessage(sessionName, Date.Now))

		Dim sessionType As eSessionType = eSessionType.Unknown

		' "R" and "T" both report a race session type, but only "R" is lap limited; anything else
		' stays Unknown.
		If MessageHasRequiredFields(ajObj, "RACE_TYPE") Then
			' R = Race, T = Time Trial/Qual, P = Practice
			If CStr(ajObj("RACE_TYPE")) = "R" OrElse CStr(ajObj("RACE_TYPE")) = "T" Then
				_isLapLimited = CStr(ajObj("RACE_TYPE")) = "R"
				sessionType = eSessionType.Race
			End If
		End If

		' For a lap-limited session TIME_LAP is the lap count; otherwise it is minutes, so "45"
		' gives a length of 2700 seconds. Values left from the reset stay zero when the field is
		' absent.
		If MessageHasRequiredFields(ajObj, "TIME_LAP") Then
			'Only one of these is possible
			If _isLapLimited Then
				' A non-integer TIME_LAP leaves the lap count at 0.
				Integer.TryParse(CStr(ajObj("TIME_LAP")), _numberOfLaps)
			Else
				Dim sessionMinutes As Integer = 0
				Integer.TryParse(CStr(ajObj("TIME_LAP")), sessionMinutes)
				_sessionLength = sessionMinutes * 60
			End If
		End If

		' Session info precedes the initial heartbeat and track layout, and the session is marked
		' defined only after all three are queued.
		toReturn.Add(New SessionInfoMessage(sessionName, sessionName, sessionType, Me, Date.Now, _numberOfLaps, _sessionLength, Nothing))
		toReturn.Add(New HeartbeatMessage(eTrackStatus.NONE, _numberOfLaps, _sessionLength, Double.MaxValue, Double.MaxValue))
		toReturn.Add(CreateDefaultSectorTrack)

		_isSessionDefined = True

		Return toReturn
	End Function

	''' <summary>
	''' Emits one driver message per frame with no per-session duplicate check, unlike scoreboard
	''' rows.
	''' </summary>
	Private Function ProcessDriverJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)

		If Not MessageHasRequiredFields(ajObj, "CARNO", $"DRIVER_{LanguageLetter}") Then
			Return toReturn
		End If

		Dim carNumber As String = CStr(ajObj("CARNO"))
		Dim jsonDrivername As String = CStr(ajObj($"DRIVER_{LanguageLetter}"))

		toReturn.Add(New DriverMessage("", jsonDrivername, carNumber, True))

		Return toReturn
	End Function

	Private Function ProcessFlagJsonObject(ajObj As JObject) As List(Of BaseTimingMessage)
		' This function is called FlagObject from racenow,
		' This function should produce heartbeat messages when flag change is happend
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "flag") Then
			Return toReturn
		End If

		Dim jsonFlag As String = CStr(ajObj("flag"))
		If String.IsNullOrEmpty(jsonFlag) Then
			Return toReturn
		End If

		' GREEN stays in effect for any flag letter other than g, f, r or y.
		Dim trackStatusToSend As eTrackStatus = eTrackStatus.GREEN
		Dim lapsToGoCount As Integer = Integer.MaxValue
		Dim togoString As String = ""

		Select Case jsonFlag.ToLower
			Case "g"
				trackStatusToSend = eTrackStatus.NONE
			Case "f"
				trackStatusToSend = eTrackStatus.CHECKERED
			Case "r"
				trackStatusToSend = eTrackStatus.RED
			Case "y"
				trackStatusToSend = eTrackStatus.YELLOW
			Case Else

		End Select

		If MessageHasRequiredFields(ajObj, "togo") Then
			' In case of Lap orientation this is number of laps to go
			' In case of time oriented this is time remaining (00:20 etc)
			togoString = CStr(ajObj("togo"))
			Dim convertedTime As Double = LapTimeStrings.ConvertTimeStringToDouble(togoString, CultureInfo.InvariantCulture)
		End If

		If MessageHasRequiredFields(ajObj, "time") Then
			_sessionTime = LapTimeStrings.ConvertTimeStringToDouble(CStr(ajObj("time")), CultureInfo.InvariantCulture)
		End If

		' Laps to go are reported only for a lap-limited session with an integer "togo"; otherwise
		' remaining time is session length minus session time, e.g. 2700 - 600 = 2100.
		If _sessionTime <> 0 Then
			If togoString <> "" Then
				If _isLapLimited AndAlso Integer.TryParse(togoString, lapsToGoCount) Then
					toReturn.Add(New HeartbeatMessage(trackStatusToSend, lapsToGoCount, -1, _sessionTime, _sessionTime))
				Else
					toReturn.Add(New HeartbeatMessage(trackStatusToSend, -1, _sessionLength - _sessionTime, _sessionTime, _sessionTime))
				End If
			Else
				toReturn.Add(New HeartbeatMessage(trackStatusToSend, -1, _sessionLength - _sessionTime, _sessionTime, _sessionTime))
			End If

		End If

		Return toReturn
	End Function

	''' <summary>
	''' Each row needs CARNO and the language-specific team name, otherwise it is skipped; missing
	''' maker, tire or class default to "Unknown".
	''' </summary>
	Private Function ProcessScoreboardTableMessage(ajObj As JObject) As List(Of BaseTimingMessage)
		Dim toReturn As New List(Of BaseTimingMessage)
		If Not MessageHasRequiredFields(ajObj, "rows") Then
			Return toReturn
		End If

		For Each vehicle As JObject In ajObj("rows")
			If Not MessageHasRequiredFields(vehicle, "CARNO", $"TEAM_{LanguageLetter}") Then
				Continue For
			End If

			Dim carNumber As String = CStr(vehicle("CARNO"))
			Dim jsonTeamName As String = CStr(vehicle($"TEAM_{LanguageLetter}"))
			Dim driverName As String = ""

			Dim carMaker = "Unknown"
			Dim carTire = "Unknown"
			Dim carClass = "Unknown"

			If MessageHasRequiredFields(vehicle, $"DRIVER_{LanguageLetter}") Then
				driverName = CStr(vehicle($"DRIVER_{LanguageLetter}"))
			End If
			If MessageHasRequiredFields(vehicle, "MAKER") Then
				carMaker = CStr(vehicle("MAKER"))
			End If
			If MessageHasRequiredFields(vehicle, "TIRE") Then
				carTire = CStr(vehicle("TIRE"))
			End If
			If MessageHasRequiredFields(vehicle, "RACE_CLASS") Then
				carClass = CStr(vehicle("RACE_CLASS"))
			End If

			' Turns bare class codes into full names, e.g. "300" becomes "GT300" before the alias
			' lookup.
			carClass = carClass.Replace("300", "GT300")
			carClass = carClass.Replace("500", "GT500")

			Dim sessionClass As String = "Unknown"
			' A class information message is emitted for each row with a known class, repeated
			' across rows and frames.
			If carClass <> "Unknown" Then
				sessionClass = myCategoryAlias.GetCategoryDescription(carClass, carClass)
				Dim classInfoMessage = New ClassInformationMessage(sessionClass, sessionClass)
				toReturn.Add(classInfoMessage)
			End If

			' The competitor message is sent only the first time a car number appears in the
			' session; the Car entry then records driver names.
			If Not _listOfCars.ContainsKey(carNumber) Then
				Dim competitorMessage As New CompetitorMessage(carNumber, carNumber, 0, 0, carClass, jsonTeamName, carMaker)
				toReturn.Add(competitorMessage)
				_listOfCars.Add(carNumber, New Car(carNumber))
			End If
			' An absent driver name is recorded as an empty string, so a car whose rows lack a
			' driver gets one driver message with an empty name.
			If Not _listOfCars.Item(carNumber).ListOfDrivers.Contains(driverName) Then
				Dim driverMessage As New DriverMessage("", driverName, carNumber, "%^&*&^%", True)
				toReturn.Add(driverMessage)
				_listOfCars.Item(carNumber).ListOfDrivers.Add(driverName)
			End If


		Next
		Return toReturn

	End Function

	''' <summary>
	''' Builds a chain of sectors each 1000 long: with 3 sectors S1 runs from line "3" to "1", S2
	''' from "1" to "2", and S3 from "2" to "3", marked as the last. With 1 sector only S1, from "1"
	''' to "1", is made. Subclasses can override the layout.
	''' </summary>
	Protected Overridable Function CreateDefaultSectorTrack() As AdvTrackInformationMessage

		Dim sectorObj As List(Of SectorInfo) = New List(Of SectorInfo)

		sectorObj.Add(New SectorInfo("S1", CStr(_numberOfSectors), "1", 1000, False, True))
		For i = 1 To _numberOfSectors - 2
			sectorObj.Add(New SectorInfo($"S{i + 1}", CStr(i), CStr(i + 1), 1000, False, False))
		Next
		If _numberOfSectors > 1 Then
			sectorObj.Add(New SectorInfo($"S{_numberOfSectors}", CStr(_numberOfSectors - 1), CStr(_numberOfSectors), 1000, True, False))
		End If

		Dim speedTrap1 As SpeedTrapInfo = New SpeedTrapInfo("Speed1", 0)

		Dim listOfSpeedTraps As List(Of SpeedTrapInfo) = New List(Of SpeedTrapInfo)
		listOfSpeedTraps.Add(speedTrap1)

		Return New AdvTrackInformationMessage(sectorObj, New List(Of SectorInfo), New List(Of SectorInfo), listOfSpeedTraps, New List(Of SectorInfo), "Default RaceNow Track", _numberOfSectors * 1000, _numberOfSectors, $"{_numberOfSectors}", False)
	End Function

	''' <summary>
	''' Checks presence only: a missing key fails, while a key holding JSON null is a JValue rather
	''' than Nothing and passes; with no fields it returns True.
	''' </summary>
	Private Function MessageHasRequiredFields(ajObj As JObject, ParamArray aFields() As String) As Boolean
		For Each field In aFields
			If ajObj(field) Is Nothing Then Return False
		Next

		Return True
	End Function

	''' <summary>
	''' Per-session record of driver names seen for one car number, used to suppress repeated driver
	''' messages.
	''' </summary>
	Private Class Car
		Public Property CarID As String
		Public Property ListOfDrivers As List(Of String)
		Public Property ActiveDriver As String

		Public Sub New(aCarID As String)
			CarID = aCarID
			ListOfDrivers = New List(Of String)
		End Sub
	End Class

	Private Enum Language
		English
		Japanese
	End Enum

End Class
