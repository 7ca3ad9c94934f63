Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json

<BrivoVik.Core.Definitions.Communication.TSMessageParserAttribute("{A5BF6782-FD22-45C7-8E32-D9A8E7F4CAD6}", "SuperGT Live", "1.0.0")>
Public Class SuperGTLiveParser
	Implements IHttpEndPointMessageParser, IDatabaseReplayTSMessageParser

	Private Shared ReadOnly logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

	' Serialization settings
	Private mySerializeSettings As JsonSerializerSettings = New JsonSerializerSettings With {
			.TypeNameHandling = TypeNameHandling.All
	}

	' Timer for periodic polling
	Private _timer As Timer
	Private Const _timerInterval As Integer = 5000 ' 5 seconds

	' HTTP request callback
	Private _httpRequestCallback As Func(Of Definitions.Communication.BaseHttpRequest, Definitions.Communication.BaseHttpResponse)

	' Session information
	Private _apiPath As String
	Private _listOfCarsToAnalyse As New List(Of String)
	Private _carData As New Dictionary(Of String, List(Of CarLapData))
	Private _lastDownloadedContent As New Dictionary(Of String, String)
	Private _isRunning As Boolean = False
	Private _isStopping As Boolean = False
	Private _currentSessionName As String = ""
	Private _sessionTime As Double = 0
	Private _eventId As String
	Private _sessionId As String
	Private _numberOfSectors As Integer = 3	' Default to 3 sectors
	
	' Track which sectors have been processed for each car: Key = (carNumber, lapNumber), Value = HashSet of Sector IDs
	Private _processedSectors As New Dictionary(Of (String, Integer), HashSet(Of String))
	
	' Store car class information from CSV
	Private _carClasses As New Dictionary(Of String, String)
	Private _carTeamNames As New Dictionary(Of String, String)  ' Store team names for cars
	
	' UTC offset handling (default JST = UTC+9), used to convert the local lap timestamps to UTC
	Private _utcOffsetHours As Double = 9.0
	
	' Track session start (TOD) and cache the first converted value once found
	Private _sessionStartTimeOfDay As Double = -1
	
	' Store hardcoded driver names
	Private _driverNames As New Dictionary(Of (String, String), String)  ' Key = (carNumber, classDriverId), Value = DriverName
	
	Private _timerCounter As Integer = 0
	Private _lastCompletedLap As New Dictionary(Of String, Integer)
	
	' Use composite keys (carNumber, lapNumber) to prevent duplicates
	Private _processedLapFinish As New HashSet(Of (String, Integer))
	Private _carInitialized As New HashSet(Of String)
	
	' Track last driver for each car to detect driver changes
	Private _lastDriverForCar As New Dictionary(Of String, String)
	
	' Track last PitOut/PitIn per car so we emit only one per pit event
	Private _lastPitLap As New Dictionary(Of String, Integer)   ' Last lap number where PitIn was emitted, keyed by car
	Private _processedPitOut As New HashSet(Of (String, Integer)) ' Key = (carNumber, pitLapNumber)  
	Private _processedPitIn As New HashSet(Of (String, Integer)) ' Key = (carNumber, pitLapNumber)

	Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
		' Parse the additional connection information
		Try
			If aConnectionOptions IsNot Nothing AndAlso aConnectionOptions.AdditionalConnectionInformation IsNot Nothing Then
				' Look for Event and Session parameters
				If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("Event") Then
					_eventId = aConnectionOptions.AdditionalConnectionInformation("Event")
				End If
				
				If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("Session") Then
					_sessionId = aConnectionOptions.AdditionalConnectionInformation("Session")
				End If
				
				' Look for number of sectors parameter (default to 3 if not provided or invalid)
				Dim sectorValue As Integer
				If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("number of sectors") AndAlso 
				   Integer.TryParse(aConnectionOptions.AdditionalConnectionInformation("number of sectors"), sectorValue) Then
					If sectorValue > 0 Then
						_numberOfSectors = sectorValue
					End If
				End If
				
				' Look for UTC offset parameter in hours (rounded to whole minutes, at most 14 hours)
				If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("utc offset") Then
					Dim utcOffsetText As String = aConnectionOptions.AdditionalConnectionInformation("utc offset")
					Dim parsedOffset As Double
					Dim offsetMinutes As Double = Double.NaN
					If Double.TryParse(utcOffsetText, NumberStyles.Any, CultureInfo.InvariantCulture, parsedOffset) AndAlso Not Double.IsNaN(parsedOffset) AndAlso Not Double.IsInfinity(parsedOffset) Then
						offsetMinutes = Math.Round(parsedOffset * 60)
					End If
					
					If Not Double.IsNaN(offsetMinutes) AndAlso Math.Abs(offsetMinutes) <= 840 Then
						_utcOffsetHours = offsetMinutes / 60
					Else
						logger.Warn("{3B7D2E60-14A9-4C3E-8D51-7A6F0B9C2E45}", $"Ignoring invalid 'utc offset' value '{utcOffsetText}', keeping {_utcOffsetHours} hours")
					End If
				End If
			End If
			
			' Compose API path for convenience
			_apiPath = _eventId & "/" & _sessionId
			
			' Ensure the API path ends with "/"
			If Not String.IsNullOrEmpty(_apiPath) Then
				If Not _apiPath.EndsWith("/") Then
					_apiPath &= "/"
				End If
				If Not _apiPath.StartsWith("/") Then
					_apiPath = "/" & _apiPath
				End If
			End If
			
			' Set session name
			If Not String.IsNullOrEmpty(_eventId) AndAlso Not String.IsNullOrEmpty(_sessionId) Then
				_currentSessionName = $"Super GT {_eventId} - {_sessionId}"
			Else
				_currentSessionName = "Super GT Session"
			End If
			
		Catch ex As Exception
			logger.Error(ex, "{ACEF5812-7C78-4DA1-AFAF-E98A34D57B4C}", "Error initializing SuperGTLiveParser")
		End Try
	End Sub

	Public Sub Initialize(makeRequestCallback As Func(Of Definitions.Communication.BaseHttpRequest, Definitions.Communication.BaseHttpResponse)) Implements IHttpEndPointMessageParser.Initialize
		' Store the callback function
		_httpRequestCallback = makeRequestCallback
	End Sub

	Public Sub Start() Implements IHttpEndPointMessageParser.Start
		_isRunning = True
		_isStopping = False
		
		Dim initMessages As BaseTimingMessage() = GetInitializationMessages()
		SendMessages(initMessages)
		
		_timer = New Timer(AddressOf HandleTimerCallback, Nothing, _timerInterval, Threading.Timeout.Infinite)
	End Sub

	Public Sub [Stop]() Implements IHttpEndPointMessageParser.Stop
		_isStopping = True
		_isRunning = False
		
		If _timer IsNot Nothing Then
			_timer.Dispose()
			_timer = Nothing
		End If
	End Sub

	Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
		Dim messageList As New List(Of BaseTimingMessage)
		
		messageList.Add(New EventMessage(_currentSessionName, Date.Now))
		
		Dim sessionInfo As BaseTimingMessage = CreateSessionInfoMessage()
		messageList.Add(sessionInfo)
		
		messageList.Add(CreateDefaultTrackConfig(_numberOfSectors))
		
		' Also add the raw json version of all of the messages
		Dim jsonMessages As New List(Of RawTextMessage)
		For Each message In messageList
			jsonMessages.Add(New RawTextMessage(message.MessageTime, JsonConvert.SerializeObject(message, mySerializeSettings)))
		Next
		messageList.InsertRange(0, jsonMessages)
		
		Return messageList.ToArray()
	End Function

	Private Function CreateSessionInfoMessage() As SessionInfoMessage
		Dim sessionType As Definitions.Enums.eSessionType = Definitions.Enums.eSessionType.Race
		If Not String.IsNullOrEmpty(_sessionId) AndAlso _sessionId.ToLower().Contains("final") Then
			sessionType = Definitions.Enums.eSessionType.HeatRace
		End If
		
		Dim sessionInfo As SessionInfoMessage = New SessionInfoMessage(_currentSessionName, _currentSessionName, sessionType, Me, Date.Now)
		sessionInfo.UTCOffset = _utcOffsetHours
		
		' Include session start time of day when available
		If _sessionStartTimeOfDay > 0 Then
			sessionInfo.SessionTimeOfDayMode = Definitions.Enums.eSessionTimeOfDayMode.UTCSeconds
			sessionInfo.SessionStartTime = _sessionStartTimeOfDay
		End If
		
		Return sessionInfo
	End Function

	Private Function UpdateSessionStartTimeOfDay(data As List(Of CarLapData)) As Boolean
		If _sessionStartTimeOfDay > 0 OrElse data Is Nothing Then
			Return False
		End If
		
		For Each lapData As CarLapData In data
			' Look for the first lap to calculate session start time
			If lapData.TotalTime > 0 AndAlso Not String.IsNullOrEmpty(lapData.TimeFired) Then
				Dim lapCrossingTime As Double = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lapData.TimeFired, "'"c)
				
				If lapCrossingTime >= 0 Then
					' Calculate session start time: lap crossing time minus lap time
					Dim sessionStartTime As Double = lapCrossingTime - lapData.TotalTime
					
					' Handle day wrap-around (if negative, add a day)
					If sessionStartTime < 0 Then
						sessionStartTime += 86400 ' Add seconds in a day
					End If
					
					If sessionStartTime >= 0 Then
						' Convert local timestamp to UTC for server time of day
						' TimeFired is in local track time (UTC + _utcOffsetHours), convert to UTC
						Dim jstTime As DateTime = DateTime.UtcNow.AddHours(_utcOffsetHours)  ' Current UTC time in local track time
						Dim jstStartOfDay As Double = (jstTime.Date - New DateTime(1970, 1, 1)).TotalSeconds - (_utcOffsetHours * 3600)  ' Start of day in UTC
						_sessionStartTimeOfDay = jstStartOfDay + sessionStartTime  ' Session start in UTC
						
						' Make sure it's in the past relative to current UTC time
						Dim currentUtcTime As Double = (DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds
						If _sessionStartTimeOfDay > currentUtcTime Then
							_sessionStartTimeOfDay -= 86400 ' Subtract a Day
						End If
						
						logger.InfoExt("{6E1C4B0A-95D2-4C77-9B58-2F0A7C3D8E14}", $"Session start time of day set to {DateTimeOffset.FromUnixTimeMilliseconds(CLng(_sessionStartTimeOfDay * 1000)).ToOffset(TimeSpan.FromHours(_utcOffsetHours)):yyyy-MM-dd HH:mm:ss} (UTC{_utcOffsetHours:+0.##;-0.##})")	' Convert back to local time for display
						Return True
					End If
				End If
			End If
		Next

		Return False
	End Function

	Private Function GetTimeOfDay(sessionTime As Double) As Double
		If _sessionStartTimeOfDay <= 0 OrElse sessionTime < 0 Then
			Return -1
		End If
		Return _sessionStartTimeOfDay + sessionTime
	End Function

	Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
		Dim message As BaseTimingMessage = JsonConvert.DeserializeObject(Of BaseTimingMessage)(streamData, mySerializeSettings)
		
		Return (New List(Of BaseTimingMessage) From {
			New RawTextMessage(streamData),
			message
		}).ToArray()
	End Function

	Public Function FastForwardToBeginningOfSession(ByVal completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
		' Super GT Live doesn't send a StaticSessionMessage, so the SessionInfoMessage created by this parser marks the start of the session.
		For i As Integer = 0 To completeMessageList.Count - 1
			If TypeOf (completeMessageList(i)) Is SessionInfoMessage Then
				Return i
			End If
		Next
		Return 0
	End Function

	Private Sub HandleTimerCallback(state As Object)
		If _isStopping Then Return

		Try
			Dim carUpdatesList As New List(Of BaseTimingMessage)
			Dim unifiedMessageList As New List(Of BaseTimingMessage)
			Dim rawTextMessages As New List(Of RawTextMessage)

			If _listOfCarsToAnalyse.Count = 0 Then
				' Load hardcoded driver names first
				If _driverNames.Count = 0 Then
					LoadDriverNames()
				End If
				
				' Download and process the unofficial results file to get cars
				Dim unofficialResultsPath = $"{_apiPath}Unofficial-Results.csv"
				Dim resultsContent = DownloadFile(unofficialResultsPath)
				
				If Not String.IsNullOrEmpty(resultsContent) Then
					' Parse and extract car numbers and class information
					Dim lines As String() = resultsContent.Split({Environment.NewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
					Dim carNumberColumnIndex As Integer = -1
					Dim classColumnIndex As Integer = -1
					Dim driverColumnIndex As Integer = -1
					Dim teamColumnIndex As Integer = -1
					Dim uniqueClasses As New HashSet(Of String)
					
					If lines.Length > 1 Then
						' Parse headers to find column indexes
						Dim headers As String() = SplitCSVLine(lines(1))
						For i As Integer = 0 To headers.Length - 1
							Dim header As String = headers(i).Trim().Trim(""""c)
							If header.Equals("CarNo", StringComparison.OrdinalIgnoreCase) Then
								carNumberColumnIndex = i
							ElseIf header.Equals("Class", StringComparison.OrdinalIgnoreCase) Or header.Equals("Category", StringComparison.OrdinalIgnoreCase) Then
								classColumnIndex = i
							ElseIf header.Equals("Driver", StringComparison.OrdinalIgnoreCase) Or header.Equals("Drivers", StringComparison.OrdinalIgnoreCase) Then
								driverColumnIndex = i
							ElseIf header.Equals("Team", StringComparison.OrdinalIgnoreCase) Or 
								   header.Equals("TeamName", StringComparison.OrdinalIgnoreCase) Or
								   header.Equals("Team Name", StringComparison.OrdinalIgnoreCase) Or
								   header.Equals("CarName", StringComparison.OrdinalIgnoreCase) Then
								teamColumnIndex = i
							End If
						Next
						
						If carNumberColumnIndex >= 0 Then
							' Process data rows to extract car numbers and class info
							For i As Integer = 2 To lines.Length - 1 ' Skip headers and note rows
								Dim line = lines(i)
								Dim columns As String() = SplitCSVLine(line)
								
								If columns.Length > carNumberColumnIndex Then
									Dim carNumber As String = columns(carNumberColumnIndex).Trim().Trim(""""c)
									
									' Get class information if available
									Dim carClass As String = "Unknown"
									If classColumnIndex >= 0 AndAlso columns.Length > classColumnIndex Then
										carClass = columns(classColumnIndex).Trim().Trim(""""c)
										If String.IsNullOrEmpty(carClass) Then
											carClass = "Unknown"
										End If
									End If
									
									' Get driver information if available
									Dim driverName As String = ""
									If driverColumnIndex >= 0 AndAlso columns.Length > driverColumnIndex Then
										driverName = columns(driverColumnIndex).Trim().Trim(""""c)
									End If
									
									' Get team name if available
									Dim teamName As String = ""
									If teamColumnIndex >= 0 AndAlso columns.Length > teamColumnIndex Then
										teamName = columns(teamColumnIndex).Trim().Trim(""""c)
									End If
									
									If Not String.IsNullOrEmpty(carNumber) AndAlso carNumber.ToLower() <> "carno" AndAlso Not _listOfCarsToAnalyse.Contains(carNumber) Then
										_listOfCarsToAnalyse.Add(carNumber)
										
										' Store car class mapping
										If Not _carClasses.ContainsKey(carNumber) Then
											_carClasses.Add(carNumber, carClass)
										End If
										
										' Store car team name mapping
										If Not _carTeamNames.ContainsKey(carNumber) AndAlso Not String.IsNullOrEmpty(teamName) Then
											_carTeamNames.Add(carNumber, teamName)
										End If
										
										' Collect unique classes
										uniqueClasses.Add(carClass)
										
										' Emit CompetitorMessage for the new car with class and team name
										carUpdatesList.Add(New CompetitorMessage(carNumber, carNumber, 0, 11, carClass, teamName, ""))

										' Get driver names (class and driver id hard coded for now) from hardcoded dictionary
										Dim carNumberClassAndDriverIdKey As (String, String) = (carNumber, "A")
										Dim car1Driver = If(_driverNames.ContainsKey(carNumberClassAndDriverIdKey), _driverNames(carNumberClassAndDriverIdKey), "")

										carNumberClassAndDriverIdKey = (carNumber, "B")
										Dim car2Driver = If(_driverNames.ContainsKey(carNumberClassAndDriverIdKey), _driverNames(carNumberClassAndDriverIdKey), "")
										
										' Create DriverMessages - order matters! Primary driver must be created first
										carUpdatesList.Add(New DriverMessage("", car1Driver, carNumber, True, False))   ' Primary driver (A)
										carUpdatesList.Add(New DriverMessage("", car2Driver, carNumber, False, True))    ' Secondary drivers (B)
									End If
								End If
							Next
							
							' Create ClassInformationMessage for each unique class found
							For Each classCategory As String In uniqueClasses
								carUpdatesList.Add(New ClassInformationMessage(classCategory, classCategory))
							Next
						End If
					End If
					
					' Process and send initialization messages for driver names
					For Each message In carUpdatesList
						rawTextMessages.Add(New RawTextMessage(message.MessageTime, JsonConvert.SerializeObject(message, mySerializeSettings)))
					Next
					If rawTextMessages.Count > 0 Then
						carUpdatesList.InsertRange(0, rawTextMessages)
					End If
					
					If carUpdatesList.Count > 0 Then
						SendMessages(carUpdatesList)
					End If
					
					logger.InfoExt("{8BBE1A7C-D14A-4A27-9C84-3F0E7D9E3A66}", $"Discovered cars from UnofficialResults.csv: {String.Join(", ", _listOfCarsToAnalyse)}")
				End If
			End If
			
			' Track max total time for TimeSinceUpdate functionality
			Dim maxTotalTime As Double = _sessionTime
			Dim sessionStartTimeOfDayUpdated As Boolean = False
			
			' Clear list for data messages
			carUpdatesList.Clear()
			
			' First collect all car data for session start time calculation
			Dim allCarData As New List(Of (CarNumber As String, Data As List(Of CarLapData), Content As String))
			
			' Download and process data for each car
			For Each carNumber In _listOfCarsToAnalyse
				Try
					' Download car-specific data
					Dim carContent = DownloadCarData(carNumber)
					
					If Not String.IsNullOrEmpty(carContent) Then
						' Check if content has changed for this car
						If IsNewContent(carNumber, carContent) Then
							' Parse the data
							Dim data = ParseCSVData(carContent)
							_carData(carNumber) = data ' Replace all data for this car
							
							' Store for session start calculation
							allCarData.Add((carNumber, data, carContent))
						End If
						
						' Calculate max total time for this car's data (even if not new content)
						If _carData.ContainsKey(carNumber) AndAlso _carData(carNumber).Count > 0 Then
							Dim carMaxTotalTime As Double = _carData(carNumber).Max(Function(lap) lap.TotalTime)

							If carMaxTotalTime > maxTotalTime Then
								maxTotalTime = carMaxTotalTime
							End If
						End If
					End If
				Catch ex As Exception
					logger.Error(ex, "{7D8E1F3C-AD72-4E24-B5CB-F01C3A1E9DEA}", $"Error downloading or processing data for car {carNumber}")
				End Try
			Next
			
			' Calculate session start time using first lap data from all cars
			For Each carData In allCarData
				If UpdateSessionStartTimeOfDay(carData.Data) Then
					sessionStartTimeOfDayUpdated = True
					Exit For ' Only need to calculate once, use first car with valid data
				End If
			Next
			
			' Now process all car data for message generation
			For Each carData In allCarData
				Try
					' Process each car's data into relevant messages
					carUpdatesList.AddRange(ProcessCarData(carData.CarNumber, carData.Data))
					UpdateLastContent(carData.CarNumber, carData.Content)
				Catch ex As Exception
					logger.Error(ex, "{7D8E1F3C-AD72-4E24-B5CB-F01C3A1E9DEA}", $"Error processing data for car {carData.CarNumber}")
				End Try
			Next
			
			' Sort all messages by session time before sending
			unifiedMessageList = carUpdatesList.OrderBy(Function(m) If(TypeOf m Is Definitions.Communication.ISessionTimeMessage, DirectCast(m, Definitions.Communication.ISessionTimeMessage).SessionTime, If(TypeOf m Is SpeedTrapCrossingMessage, DirectCast(m, SpeedTrapCrossingMessage).SessionTime, Double.MaxValue))).ToList()
			
			' If we updated the session start time of day, send an updated SessionInfoMessage at the beginning
			If sessionStartTimeOfDayUpdated Then
				unifiedMessageList.Insert(0, CreateSessionInfoMessage())
			End If
			
			' Update session time
			_sessionTime = maxTotalTime
			
			Dim updatedRawTextMessages As New List(Of RawTextMessage)
			For Each message In unifiedMessageList
				updatedRawTextMessages.Add(New RawTextMessage(message.MessageTime, JsonConvert.SerializeObject(message, mySerializeSettings)))
			Next
			
			If updatedRawTextMessages.Count > 0 Then
				unifiedMessageList.InsertRange(0, updatedRawTextMessages)
			End If
				
			SendMessages(unifiedMessageList)
			
			If _timerCounter = 60 Then
				_timerCounter = 0
			Else
				_timerCounter += 1
			End If

		Catch ex As Exception
			logger.Error(ex, "{E2AC6D8A-F9C7-4DBE-A5C4-BB3D6FD7A321}", "Error in timer callback")
		Finally
			' Restart the timer if we're still running
			Dim pollTimer As Timer = _timer
			If _isRunning AndAlso Not _isStopping AndAlso pollTimer IsNot Nothing Then
				Try
					pollTimer.Change(_timerInterval, Threading.Timeout.Infinite)
				Catch ex As ObjectDisposedException
					' Timer was disposed by Stop; nothing to restart
				End Try
			End If
		End Try
	End Sub

	Private Function IsNewContent(carNumber As String, content As String) As Boolean
		If Not _lastDownloadedContent.ContainsKey(carNumber) Then
			Return True
		End If

		' Check the last line of content only
		Dim lastProcessedSignature As String = _lastDownloadedContent(carNumber)
		Dim currentLastLine As String = String.Empty
		
		If Not String.IsNullOrEmpty(content) Then
			Dim lines As String() = content.Split({Environment.NewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
			
			If lines.Length > 0 Then
				currentLastLine = lines(lines.Length - 1)
			End If
		End If
		
		If String.IsNullOrEmpty(currentLastLine) Then
			Return True ' No last line to compare with
		End If
		
		' Compare current last line with last processed signature
		Return lastProcessedSignature <> currentLastLine
	End Function

	Private Sub UpdateLastContent(carNumber As String, content As String)
		Dim lastLine As String = String.Empty
		
		If Not String.IsNullOrEmpty(content) Then
			Dim lines As String() = content.Split({Environment.NewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
			
			If lines.Length > 0 Then
				lastLine = lines(lines.Length - 1)
			End If
		End If
		
		If Not String.IsNullOrEmpty(lastLine) Then
			If _lastDownloadedContent.ContainsKey(carNumber) Then
				_lastDownloadedContent(carNumber) = lastLine
			Else
				_lastDownloadedContent.Add(carNumber, lastLine)
			End If
		End If
	End Sub

	Private Function DownloadFile(filePath As String) As String
		Try
			If _httpRequestCallback IsNot Nothing Then
				Dim requestInfo As New HttpGetRequestInfo(AppendCacheBuster(filePath), GetType(Object), GetType(Object))
				Dim response As BaseHttpResponse = _httpRequestCallback(requestInfo)
				
				If TypeOf response Is HttpSuccessResponse Then
					Dim successResponse As HttpSuccessResponse = CType(response, HttpSuccessResponse)
					Return successResponse.ResponseString
				End If
			End If
		Catch webEx As WebException
			' Handle file not found (404) and other HTTP errors
			If webEx.Status = WebExceptionStatus.ProtocolError Then
				Dim httpResponse As HttpWebResponse = DirectCast(webEx.Response, HttpWebResponse)

				If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = HttpStatusCode.NotFound Then
					' Don't log 404 errors as they might be normal (unofficial results file may not exist yet)
					Return String.Empty
				End If
			End If
			
			logger.Error(webEx, "{D2C7E9F8-A3B1-45D6-8E7F-2C9D1A3B4E5F}", $"Error downloading file {filePath}: {webEx.Message}")
			
			Return String.Empty
		Catch ex As Exception
			logger.Error(ex, "{F1E2D3C4-B5A6-47D8-9E0F-A1B2C3D4E5F6}", $"Error downloading file {filePath}: {ex.Message}")

			Return String.Empty
		End Try
	End Function

	Private Function DownloadCarData(carNumber As String) As String
		' Build the appropriate data file URL based on car number
		Dim dataFileName As String = $"CarNo{carNumber}.csv"
		
		Try
			' Try to download the car-specific file
			If _httpRequestCallback IsNot Nothing Then
				Dim carFilePathPath As String = dataFileName
				
				If Not String.IsNullOrEmpty(_apiPath) Then
					If _apiPath.EndsWith("/") Then
						carFilePathPath = _apiPath & dataFileName
					Else
						carFilePathPath = _apiPath & "/" & dataFileName
					End If
				End If
				
				Dim requestInfo As New HttpGetRequestInfo(AppendCacheBuster(carFilePathPath), GetType(Object), GetType(Object))
				Dim response As BaseHttpResponse = _httpRequestCallback(requestInfo)
				
				If TypeOf response Is HttpSuccessResponse Then
					Dim successResponse As HttpSuccessResponse = CType(response, HttpSuccessResponse)
					
					Return successResponse.ResponseString
				End If
			End If
		Catch webEx As WebException
			' Handle file not found (404) and other HTTP errors
			If webEx.Status = WebExceptionStatus.ProtocolError Then
				Dim httpResponse As HttpWebResponse = DirectCast(webEx.Response, HttpWebResponse)
				
				If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = HttpStatusCode.NotFound Then
					' Don't log 404 errors as they might be normal (car file may not exist yet)
					Return String.Empty
				End If
			End If
			
			logger.Error(webEx, "{5D7A8F92-3CC4-4B6A-9EBC-0F3E6A8C9D2B}", $"Error downloading data for car {carNumber}: {webEx.Message}")

			Return String.Empty
		Catch ex As Exception
			logger.Error(ex, "{B9A8C7D6-E5F4-43D2-B1A0-C9D8E7F6B5A4}", $"Error downloading data for car {carNumber}: {ex.Message}")

			Return String.Empty
		End Try
	End Function

	Private Function AppendCacheBuster(path As String) As String
		Dim delimiter As String = If(path.Contains("?"), "&", "?")
		Return $"{path}{delimiter}_ts={DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()}"
	End Function

	Private Function ParseCSVData(csvData As String) As List(Of CarLapData)
		Dim result As New List(Of CarLapData)
		Dim lines As String() = csvData.Split({Environment.NewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
		
		If lines.Length < 3 Then ' Need at least header + 1 data row (minimum 2 header lines + 1 data)
			Return result
		End If
		
		' Parse data starting after the 2 header lines (Headers and Data previous laps, and BPS in first column)
		For i As Integer = 2 To lines.Length - 1
			Dim line As String = lines(i)

			Dim fields As String() = SplitCSVLine(line)
			
			If fields.Length >= 14 Then
				Dim lapData As New CarLapData()
				' Column positions based on the example:
				' LapNumber,Best,Pit,Driver,LapTime,Sector1,Sector2,Sector3,Sector4,RankClass,Rank,TimeFired,TotalTime,Speed,Driver2
				Integer.TryParse(fields(0), lapData.LapNumber)
				lapData.Best = Not String.IsNullOrEmpty(fields(1)) ' Best lap marker
				lapData.Pit = (Not String.IsNullOrEmpty(fields(2)) AndAlso fields(2).ToLower() = "p") ' Pit stop marker - only "P" counts
				lapData.Driver = fields(3) ' Driver name
				lapData.LapTime = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(fields(4), "'"c) ' Lap time in seconds
				lapData.Sector1 = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(fields(5), "'"c) ' Sector 1 time in seconds
				lapData.Sector2 = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(fields(6), "'"c) ' Sector 2 time in seconds
				lapData.Sector3 = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(fields(7), "'"c) ' Sector 3 time in seconds
				lapData.Sector4 = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(fields(8), "'"c) ' Sector 4 time in seconds
				Integer.TryParse(fields(9), lapData.RankClass) ' Rank class position
				Integer.TryParse(fields(10), lapData.Rank) ' Overall rank position
				lapData.TimeFired = fields(11) ' Actual time of day when lap was recorded (e.g. 16'35.2217)
				lapData.TotalTime = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(fields(12), "'"c) ' Total time in race for the session
				
				Double.TryParse(fields(13), NumberStyles.Any, CultureInfo.InvariantCulture, lapData.Speed) ' Speed at start/finish line in kmph
				result.Add(lapData)
			End If
		Next
		
		Return result
	End Function

	Private Function SplitCSVLine(line As String) As String()
		' Apply split on comma except those inside quotes
		Dim csvSplit As String = ",(?=(?:[^""]*""[^""]*"")*[^""]*$)"
		Return Regex.Split(line, csvSplit)
	End Function

	Private Function ProcessCarData(carNumber As String, data As List(Of CarLapData)) As List(Of BaseTimingMessage)
		Dim result As New List(Of BaseTimingMessage)
		
		If data Is Nothing OrElse data.Count = 0 Then
			Return result
		End If
		
		' Convert list to dictionary for easier lookup
		Dim lapsDictionary As Dictionary(Of Integer, CarLapData) = data.ToDictionary(Function(l) l.LapNumber)
		
		For Each lapData As CarLapData In data
			' Check if we've already processed this lap to avoid duplicate events
			Dim lapKey As (String, Integer) = (carNumber, lapData.LapNumber)
			
			' Mark the car as initialized the first time it is seen
			If Not _carInitialized.Contains(carNumber) Then
				_carInitialized.Add(carNumber)
				
			End If
			
			' Initialize the sector dictionary for this lap if not exists
			If Not _processedSectors.ContainsKey(lapKey) Then
				_processedSectors(lapKey) = New HashSet(Of String)
			End If
			
			' Get cumulative time up to previous lap (for relative sector timing)
			Dim cumulativeTimeUpToPreviousLap As Double = 0
			If lapData.LapNumber > 1 AndAlso lapsDictionary.ContainsKey(lapData.LapNumber - 1) Then
				Dim previousLapData As CarLapData = lapsDictionary(lapData.LapNumber - 1)

				cumulativeTimeUpToPreviousLap = previousLapData.TotalTime
			End If
			
			' Check for driver changes and send driver update messages
			If Not String.IsNullOrEmpty(lapData.Driver) Then
				Dim driverChanged As Boolean = False
				
				If Not _lastDriverForCar.ContainsKey(carNumber) Then
					' First time seeing this car
					driverChanged = True
					_lastDriverForCar(carNumber) = lapData.Driver
				ElseIf _lastDriverForCar(carNumber) <> lapData.Driver Then
					' Driver has changed
					driverChanged = True
					_lastDriverForCar(carNumber) = lapData.Driver
				End If
				
				If driverChanged Then
					' Determine the driver identifier (A or B) from the CSV driver column
					Dim driverSuffix As Integer = 0
					Dim driverIdentifier As String = "A"

					Select Case lapData.Driver.Trim().ToUpper()
						Case "B"
							driverSuffix = 1
							driverIdentifier = "B"
						Case "C"
							driverSuffix = 2
							driverIdentifier = "C"
					End Select

					' Look up the correct driver name from hardcoded dictionary
					Dim driverNameKey As (String, String) = (carNumber, driverIdentifier)
					Dim correctDriverName As String = lapData.Driver ' Fallback to CSV data
					If _driverNames.ContainsKey(driverNameKey) Then
						correctDriverName = _driverNames(driverNameKey)
					End If

					' Create and add driver update message
					result.Add(New DriverUpdateMessage(carNumber, driverSuffix, correctDriverName, cumulativeTimeUpToPreviousLap))
				End If
			End If
			
			' Process each sector independently - only generate events for new data
			
			' Sector 1
			If lapData.Sector1 > 0 AndAlso Not _processedSectors(lapKey).Contains("1") Then
				Dim sectorTime As Double = cumulativeTimeUpToPreviousLap + lapData.Sector1
				
				' Check if this is a pit out event using processed set
				Dim lastPitLap As Integer = If(_lastPitLap.ContainsKey(carNumber), _lastPitLap(carNumber), -1)
				Dim pitKey As (String, Integer) = (carNumber, lastPitLap)
				If lastPitLap = lapData.LapNumber - 1 AndAlso Not _processedPitOut.Contains(pitKey) Then
					' This car's current lap is right after a pit lap and we haven't processed this pit session yet
					Dim pitOutTime As Double
					pitOutTime = sectorTime - 10

					logger.InfoExt("{PIT-OUT}", $"Car {carNumber}: PitOut at {pitOutTime:F2}s (lap {lapData.LapNumber}, previous pit lap {lastPitLap})")
					result.Add(New PitOutMessage(carNumber, pitOutTime, -1, GetTimeOfDay(pitOutTime)))
					
					' Mark this pit session as processed
					_processedPitOut.Add(pitKey)
				ElseIf lastPitLap = lapData.LapNumber - 1 AndAlso _processedPitOut.Contains(pitKey) Then
					logger.InfoExt("{PIT-OUT}", $"Car {carNumber}: PitOut SKIPPED (already processed for pit lap {lastPitLap})")
				End If

				result.Add(New HeartbeatMessage(Definitions.Enums.eTrackStatus.AllClear, -1, -1, sectorTime, GetTimeOfDay(sectorTime)))
				
				' Create AdvSectorTimeLineCrossing for Sector 1
				result.Add(New AdvSectorTimeLineCrossing(carNumber, "1", GetTimeOfDay(sectorTime), lapData.Sector1, False, sectorTime, False))
				
				_processedSectors(lapKey).Add("1")
			End If
			
			' Sector 2
			If lapData.Sector2 > 0 AndAlso Not _processedSectors(lapKey).Contains("2") Then
				Dim sectorTime As Double = cumulativeTimeUpToPreviousLap + lapData.Sector1 + lapData.Sector2

				result.Add(New HeartbeatMessage(Definitions.Enums.eTrackStatus.AllClear, -1, -1, sectorTime, GetTimeOfDay(sectorTime)))

				' Create AdvSectorTimeLineCrossing for Sector 2
				result.Add(New AdvSectorTimeLineCrossing(carNumber, "2", GetTimeOfDay(sectorTime), lapData.Sector2, False, sectorTime, True))
				
				_processedSectors(lapKey).Add("2")
			End If
			
			' With 3 sectors, Sector3 is actually the end of the lap, need to account for this
			If lapData.Sector3 > 0 AndAlso Not _processedSectors(lapKey).Contains("3") Then
				Dim lapCrossing As Boolean = (_numberOfSectors = 3)
				Dim sectorTime As Double = If(lapCrossing, lapData.TotalTime, cumulativeTimeUpToPreviousLap + lapData.Sector1 + lapData.Sector2 + lapData.Sector3)

				result.Add(New HeartbeatMessage(Definitions.Enums.eTrackStatus.AllClear, -1, -1, sectorTime, GetTimeOfDay(sectorTime)))

				' Create AdvSectorTimeLineCrossing for Sector 3
				result.Add(New AdvSectorTimeLineCrossing(carNumber, "3", GetTimeOfDay(sectorTime), lapData.Sector3, lapCrossing, sectorTime, True))
				
				_processedSectors(lapKey).Add("3")
			End If
			
			' Handle Sector 4 if there are more than 3 sectors
			If _numberOfSectors > 3 AndAlso lapData.Sector4 > 0 AndAlso Not _processedSectors(lapKey).Contains("4") Then
				' For tracks with 4+ sectors, sector 4 ends at the lap crossing
				
				result.Add(New HeartbeatMessage(Definitions.Enums.eTrackStatus.AllClear, -1, -1, lapData.TotalTime, GetTimeOfDay(lapData.TotalTime)))

				' Create AdvSectorTimeLineCrossing for Sector 4
				result.Add(New AdvSectorTimeLineCrossing(carNumber, "4", GetTimeOfDay(lapData.TotalTime), lapData.Sector4, True, lapData.TotalTime, True))
				
				_processedSectors(lapKey).Add("4")
			End If
			
			' Handle pit in events (independent of sector processing)
			If lapData.Pit Then
				Dim pitEventKey As (String, Integer) = (carNumber, lapData.LapNumber)
				If Not _processedPitIn.Contains(pitEventKey) Then
					' Create PitIn message - occurs at end of pit lap (TotalTime)
					logger.InfoExt("{PIT-IN}", $"Car {carNumber}: PitIn at {lapData.TotalTime:F2}s (lap {lapData.LapNumber})")
					result.Add(New PitInMessage(carNumber, lapData.TotalTime, GetTimeOfDay(lapData.TotalTime)))

					' Mark this pit lap as processed
					_processedPitIn.Add(pitEventKey)
					_lastPitLap(carNumber) = lapData.LapNumber
				Else
					logger.InfoExt("{PIT-IN}", $"Car {carNumber}: PitIn SKIPPED (already processed for lap {lapData.LapNumber})")
				End If
				
			End If
			
			' Check if we need to add a lap finish event for a car
			If lapData.LapTime > 0 AndAlso Not _processedLapFinish.Contains(lapKey) Then
				' Add the lap finish event
				
				If (lapData.Speed > 0) Then
					result.Add(New SpeedTrapCrossingMessage(carNumber, "Speed1", lapData.Speed, lapData.LapNumber, -1, -1, lapData.TotalTime - 1, True))
				End If

				' Create BasicTimeCrossingMessage for finish line crossing
				result.Add(New BasicTimeCrossingMessage(carNumber, lapData.LapTime, lapData.TotalTime, lapData.Pit, False, GetTimeOfDay(lapData.TotalTime)))
				
				' Add LaptimeResultsUpdateMessage to track current lap number
				result.Add(New LaptimeResultsUpdateMessage(carNumber, 
													lapData.LapNumber, 
													lapData.LapTime, 
													-1, -1, 
													lapData.TotalTime))
				
				' Mark this lap as processed
				_processedLapFinish.Add(lapKey)
				
				Dim currentHighestLap As Integer = If(_lastCompletedLap.ContainsKey(carNumber), _lastCompletedLap(carNumber), 0)

				If lapData.LapNumber > currentHighestLap Then
					_lastCompletedLap(carNumber) = lapData.LapNumber
				End If
			End If
			
		Next
		
		Return result
	End Function

	' Clean up old sector data to prevent memory growth
	Private Sub CleanupOldSectorData()
		Try
			' Keep only the last 100 lap entries
			If _processedSectors.Count > 100 Then
				Dim keysToRemove = _processedSectors.Keys.Take(_processedSectors.Count - 100).ToList()

				For Each key In keysToRemove
					_processedSectors.Remove(key)
				Next
			End If
		Catch ex As Exception
			logger.Error(ex, "{D1C6B7A9-E5F4-4D3C-B2A1-F9E8D7C6B5A4}", "Error cleaning up sector data cache")
		End Try
	End Sub

	Protected Function CreateDefaultTrackConfig(numberOfSectors As Integer) As AdvTrackInformationMessage
		' For now, just create a track based on the number of sectors
		Dim sectors As New List(Of SectorInfo)
		' Create basic sector configuration
		sectors.Add(New SectorInfo("S1", CStr(numberOfSectors), "1", 1000, False, True))
		
		' Create intermediate sectors
		For i As Integer = 2 To numberOfSectors - 1
			sectors.Add(New SectorInfo($"S{i}", (i - 1).ToString(), i.ToString(), 1000, False, False))
		Next
		
		' Add final sector
		sectors.Add(New SectorInfo($"S{numberOfSectors}", (numberOfSectors - 1).ToString(), numberOfSectors.ToString(), 1000, True, False))
		
		' Create speed traps (simplified for now)
		Dim speedTraps As New List(Of SpeedTrapInfo)
		speedTraps.Add(New SpeedTrapInfo("Speed1", 0))
		
		Dim trackLength As Double = numberOfSectors * 1000 ' Just a basic calculation

		Return New AdvTrackInformationMessage(sectors, New List(Of SectorInfo), New List(Of SectorInfo), speedTraps, New List(Of SectorInfo), $"Super GT Track ({_eventId})", trackLength, numberOfSectors, numberOfSectors.ToString(), False)
	End Function

	' Load hardcoded driver names
	Private Sub LoadDriverNames()
		' Car 36: S. Tsuboi (A), K. Yamashita (B)
		_driverNames.Add(("36", "A"), "S. Tsuboi")
		_driverNames.Add(("36", "B"), "K. Yamashita")
		
		' Car 8: K. Ohta (A), H. Otsu (B)
		_driverNames.Add(("8", "A"), "K. Ohta")
		_driverNames.Add(("8", "B"), "H. Otsu")
		
		' Car 12: K. Hiramine (A), B. Baguette (B)
		_driverNames.Add(("12", "A"), "K. Hiramine")
		_driverNames.Add(("12", "B"), "B. Baguette")
		
		' Car 14: N. Fukuzumi (A), K. Oshima (B)
		_driverNames.Add(("14", "A"), "N. Fukuzumi")
		_driverNames.Add(("14", "B"), "K. Oshima")
		
		' Car 16: T. Nojiri (A), R. Sato (B)
		_driverNames.Add(("16", "A"), "T. Nojiri")
		_driverNames.Add(("16", "B"), "R. Sato")
		
		' Car 17: K. Tsukakoshi (A), Y. Nomura (B)
		_driverNames.Add(("17", "A"), "K. Tsukakoshi")
		_driverNames.Add(("17", "B"), "Y. Nomura")
		
		' Car 19: Y. Kunimoto (A), S. Sakaguchi (B)
		_driverNames.Add(("19", "A"), "Y. Kunimoto")
		_driverNames.Add(("19", "B"), "S. Sakaguchi")
		
		' Car 23: K. Chiyo (A), M. Takaboshi (B)
		_driverNames.Add(("23", "A"), "K. Chiyo")
		_driverNames.Add(("23", "B"), "M. Takaboshi")
		
		' Car 24: T. Natori (A), A. Miyake (B)
		_driverNames.Add(("24", "A"), "T. Natori")
		_driverNames.Add(("24", "B"), "A. Miyake")
		
		' Car 37: U. Sasahara (A), G. Alesi (B)
		_driverNames.Add(("37", "A"), "U. Sasahara")
		_driverNames.Add(("37", "B"), "G. Alesi")
		
		' Car 38: T. Oyu (A), R. Kobayashi (B)
		_driverNames.Add(("38", "A"), "T. Oyu")
		_driverNames.Add(("38", "B"), "R. Kobayashi")
		
		' Car 39: Y. Sekiguchi (A), S. Fenestraz (B)
		_driverNames.Add(("39", "A"), "Y. Sekiguchi")
		_driverNames.Add(("39", "B"), "S. Fenestraz")
		
		' Car 64: R. Okusa (A), I. Fraga (B)
		_driverNames.Add(("64", "A"), "R. Okusa")
		_driverNames.Add(("64", "B"), "I. Fraga")
		
		' Car 100: N. Yamamoto (A), T. Makino (B)
		_driverNames.Add(("100", "A"), "N. Yamamoto")
		_driverNames.Add(("100", "B"), "T. Makino")
		
		' Car 2: Y. Tsutsumi (A), K. Urabe (B)
		_driverNames.Add(("2", "A"), "Y. Tsutsumi")
		_driverNames.Add(("2", "B"), "K. Urabe")
		
		' Car 4: N. Taniguchi (A), T. Kataoka (B)
		_driverNames.Add(("4", "A"), "N. Taniguchi")
		_driverNames.Add(("4", "B"), "T. Kataoka")
		
		' Car 5: Y. Shiotsu (A), S. Arao (B)
		_driverNames.Add(("5", "A"), "Y. Shiotsu")
		_driverNames.Add(("5", "B"), "S. Arao")
		
		' Car 6: Y. Katayama (A), N. Kruetten (B)
		_driverNames.Add(("6", "A"), "Y. Katayama")
		_driverNames.Add(("6", "B"), "N. Kruetten")
		
		' Car 7: Z. O'Sullivan (A), K. Umegaki (B), R. Ito (C)
		_driverNames.Add(("7", "A"), "Z. O'Sullivan")
		_driverNames.Add(("7", "B"), "K. Umegaki")
		_driverNames.Add(("7", "C"), "R. Ito")
		
		' Car 9: Y. Tomibayashi (A), Y. Fujiwara (B), R. Kubo (C)
		_driverNames.Add(("9", "A"), "Y. Tomibayashi")
		_driverNames.Add(("9", "B"), "Y. Fujiwara")
		_driverNames.Add(("9", "C"), "R. Kubo")
		
		' Car 11: R. Tomita (A), K. Oki (B)
		_driverNames.Add(("11", "A"), "R. Tomita")
		_driverNames.Add(("11", "B"), "K. Oki")
		
		' Car 18: T. Kobayashi (A), K. Shimbara (B)
		_driverNames.Add(("18", "A"), "T. Kobayashi")
		_driverNames.Add(("18", "B"), "K. Shimbara")
		
		' Car 20: K. Hiranaka (A), E. Shimizu (B)
		_driverNames.Add(("20", "A"), "K. Hiranaka")
		_driverNames.Add(("20", "B"), "E. Shimizu")
		
		' Car 22: H. Wada (A), M. Kano (B), M. Jyonai (C)
		_driverNames.Add(("22", "A"), "H. Wada")
		_driverNames.Add(("22", "B"), "M. Kano")
		_driverNames.Add(("22", "C"), "M. Jyonai")
		
		' Car 25: T. Matsui (A), R. Horachi (B)
		_driverNames.Add(("25", "A"), "T. Matsui")
		_driverNames.Add(("25", "B"), "R. Horachi")
		
		' Car 26: H. Yasuda (A), L. Jungwoo (B)
		_driverNames.Add(("26", "A"), "H. Yasuda")
		_driverNames.Add(("26", "B"), "L. Jungwoo")
		
		' Car 30: H. Nagai (A), H. Taira (B), M. Orido (C)
		_driverNames.Add(("30", "A"), "H. Nagai")
		_driverNames.Add(("30", "B"), "H. Taira")
		_driverNames.Add(("30", "C"), "M. Orido")
		
		' Car 31: K. Kotaka (A), M. Koyama (B), C. Wurz (C)
		_driverNames.Add(("31", "A"), "K. Kotaka")
		_driverNames.Add(("31", "B"), "M. Koyama")
		_driverNames.Add(("31", "C"), "C. Wurz")
		
		' Car 32: H. Ishiura (A), T. Suzuki (B)
		_driverNames.Add(("32", "A"), "H. Ishiura")
		_driverNames.Add(("32", "B"), "T. Suzuki")
		
		' Car 45: K. Cozzolino (A), T. Shinohara (B)
		_driverNames.Add(("45", "A"), "K. Cozzolino")
		_driverNames.Add(("45", "B"), "T. Shinohara")
		
		' Car 48: T. Ida (A), Y. Shibata (B)
		_driverNames.Add(("48", "A"), "T. Ida")
		_driverNames.Add(("48", "B"), "Y. Shibata")
		
		' Car 52: H. Yoshida (A), S. Nonaka (B)
		_driverNames.Add(("52", "A"), "H. Yoshida")
		_driverNames.Add(("52", "B"), "S. Nonaka")
		
		' Car 56: J. Oliveira (A), K. Hirate (B)
		_driverNames.Add(("56", "A"), "J. Oliveira")
		_driverNames.Add(("56", "B"), "K. Hirate")
		
		' Car 60: H. Yoshimoto (A), S. Kohno (B)
		_driverNames.Add(("60", "A"), "H. Yoshimoto")
		_driverNames.Add(("60", "B"), "S. Kohno")
		
		' Car 61: T. Iguchi (A), H. Yamauchi (B)
		_driverNames.Add(("61", "A"), "T. Iguchi")
		_driverNames.Add(("61", "B"), "H. Yamauchi")
		
		' Car 62: Y. Hiraki (A), R. Hiraki (B)
		_driverNames.Add(("62", "A"), "Y. Hiraki")
		_driverNames.Add(("62", "B"), "R. Hiraki")
		
		' Car 65: N. Gamou (A), T. Suganami (B)
		_driverNames.Add(("65", "A"), "N. Gamou")
		_driverNames.Add(("65", "B"), "T. Suganami")
		
		' Car 87: K. Matsuura (A), Y. Motojima (B)
		_driverNames.Add(("87", "A"), "K. Matsuura")
		_driverNames.Add(("87", "B"), "Y. Motojima")
		
		' Car 88: T. Kogure (A), D. Kvyat (B)
		_driverNames.Add(("88", "A"), "T. Kogure")
		_driverNames.Add(("88", "B"), "D. Kvyat")
		
		' Car 96: M. Nitta (A), S. Takagi (B)
		_driverNames.Add(("96", "A"), "M. Nitta")
		_driverNames.Add(("96", "B"), "S. Takagi")
		
		' Car 360: T. Aoki (A), R. Arakawa (B)
		_driverNames.Add(("360", "A"), "T. Aoki")
		_driverNames.Add(("360", "B"), "R. Arakawa")
		
		' Car 666: T. Kondo (A), H. King (B)
		_driverNames.Add(("666", "A"), "T. Kondo")
		_driverNames.Add(("666", "B"), "H. King")
		
		' Car 777: T. Fujii (A), C. Fagg (B)
		_driverNames.Add(("777", "A"), "T. Fujii")
		_driverNames.Add(("777", "B"), "C. Fagg")
		
		logger.InfoExt("{DRIVERS-LOAD}", $"Loaded {_driverNames.Count} hardcoded driver names")
	End Sub

	Private Sub SendMessages(messages As IEnumerable(Of BaseTimingMessage))
		If messages IsNot Nothing AndAlso messages.Any() Then
			RaiseEvent SendTimingMessagesEvent(Me, New SendTimingMessagesEventArgs(messages.ToArray()))
		End If
	End Sub

	' Helper method to set timeout on WebClient (using reflection for .NET version compatibility)
	Private Sub SetTimeout(client As WebClient, timeout As Integer)
		Try
			Dim timeoutProperty As PropertyInfo = client.GetType().GetProperty("Timeout", BindingFlags.Instance Or BindingFlags.NonPublic)

			If timeoutProperty IsNot Nothing Then
				timeoutProperty.SetValue(client, timeout)
			End If
		Catch ex As Exception
			logger.Warn("{A7C3D9E2-F816-40B7-A5CB-E21D984FCAD3}", "Failed to set WebClient timeout: " & ex.Message)
		End Try
	End Sub

	Class CarLapData
		Public Property LapNumber As Integer
		Public Property Driver As String
		Public Property LapTime As Double
		Public Property Sector1 As Double
		Public Property Sector2 As Double
		Public Property Sector3 As Double
		Public Property Sector4 As Double
		Public Property RankClass As Integer
		Public Property Rank As Integer
		Public Property TimeFired As String
		Public Property TotalTime As Double ' Total elapsed time in session
		Public Property Speed As Double ' Speed at start/finish line
		Public Property Best As Boolean
		Public Property Pit As Boolean

		Public Sub New()
		End Sub
	End Class

	Public Event SendTimingMessagesEvent As EventHandler(Of SendTimingMessagesEventArgs) Implements IHttpEndPointMessageParser.SendTimingMessagesEvent

	Private Event ErrorReceivedFromHttpEndPoint As ErrorReceivedFromHttpEndPointServerHandler Implements IHttpEndPointMessageParser.ErrorReceivedFromHttpEndPointServer

End Class
