' Turns a stream of XML-like timing text into timing messages. Socket and database-replay text
' enters through ProcessStream and text files through ParseFile; both join partial chunks with
' GetStringToProcess, load the result with HtmlAgilityPack, and handle every SESSION node before
' every TIME node. Session nodes set the event, session identity, start time and competitor and
' driver lists, and clear per-session state when the session id changes. Time nodes become
' line-crossing and pit messages whose times are counted from the session start time. After a
' connection is made, a one-shot timer re-sends a driver request every 30 seconds until driver
' data arrives or the socket closes.
Imports System.IO
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports HtmlAgilityPack

''' <summary>
''' The attribute carries the same GUID that PROTOCOL_ID parses.
''' </summary>
<TSMessageParserAttribute("{C7C00DAA-E587-4991-AC35-5B59B0B7703E}", "Wige (1 Sector VLN)", "1.0.0")>
Public Class WigeProtocol
    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser
    Implements ISetSessionStartTimeMessageParser

    ''' <summary>
    ''' Overridable, so a derived parser can replace the id it reports.
    ''' </summary>
    Protected Overridable Property PROTOCOL_ID As Guid = Guid.Parse("{C7C00DAA-E587-4991-AC35-5B59B0B7703E}")


    ''' <summary>
    ''' Returns False and records the count the first time it is seen, and True for every repeat;
    ''' HandleSessionNode clears the set on a session change, so repeats are only detected within
    ''' one session.
    ''' </summary>
    Protected Function MessageHasBeenReceived(aCount As ULong) As Boolean
        If Not myCountHashset.Contains(aCount) Then
            myCountHashset.Add(aCount)
            Return False
        End If
        Return True
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Only the keys "Session Start Time" and "Session ID" are read; any other key is ignored.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)

        ' try getting different values from connection options
        For Each aOption In aConnectionOptions.AdditionalConnectionInformation
            Select Case aOption.Key
                Case "Session Start Time"
                    ' Four time-only formats are tried in turn, with or without a leading hour
                    ' zero and milliseconds; with no date in the pattern the parsed value takes
                    ' the current date, so "9:05:30" becomes today at 09:05:30.000.
                    If Not (DateTime.TryParseExact(aOption.Value, "HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime) _
                            OrElse DateTime.TryParseExact(aOption.Value, "H:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime) _
                            OrElse DateTime.TryParseExact(aOption.Value, "HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime) _
                            OrElse DateTime.TryParseExact(aOption.Value, "H:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime)) Then
                        ' A value that matches no format leaves the start time at MinValue, which
                        ' SetSessionStartTime treats as not yet known.
                        mySessionStartTime = DateTime.MinValue
                    End If
                Case "Session ID"
                    mySessionID = aOption.Value
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Set once a driver batch produces messages; HandleTimerTick then stops re-sending the driver
    ''' request.
    ''' </summary>
    Private myDriverMessageReceived As Boolean = False
    Private myIsRaceSession As Boolean = False
    Private Const DRIVER_REQUEST_TIMER_DURATION As Integer = 30000
    ''' <summary>
    ''' One-shot timer that HandleTimerTick re-arms after each tick.
    ''' </summary>
    Private myDriverRequestTimer As Threading.Timer

    Private myReplayTimer As Timers.Timer
    Private myCurrentIndexInList As Integer
    Private myListOfMessagesForReplay As List(Of WigeTSMessageContainer)

    ''' <summary>
    ''' Counts already seen by MessageHasBeenReceived; cleared whenever the session id changes.
    ''' </summary>
    Private myCountHashset As HashSet(Of ULong) = New HashSet(Of ULong)

    Private mySessionID As String
    Protected mySessionType As Enums.eSessionType = Enums.eSessionType.Unknown
    ''' <summary>
    ''' Driver names per car, filled by HandleDriverTag and cleared on a session change.
    ''' </summary>
    Protected myCarInformations As List(Of WigeCarInformation) = New List(Of WigeCarInformation)

    ''' <summary>
    ''' Number of consecutive chunks buffered without a closing tag; GetStringToProcess gives up
    ''' after five.
    ''' </summary>
    Private incompleteMessageCounter As Integer = 0
    ''' <summary>
    ''' Unfinished text carried over to be prepended to the next chunk.
    ''' </summary>
    Private lastMessage As String = ""

    ''' <summary>
    ''' Latest session-relative time in seconds for which a heartbeat was emitted; reset to 0
    ''' whenever the start time is set.
    ''' </summary>
    Private lastSessionTime As Double = 0
    Private myMinTimeOfDay As DateTime = DateTime.MaxValue

    ''' <summary>
    ''' MinValue means no start time is known yet.
    ''' </summary>
    Protected mySessionStartTime As DateTime = DateTime.MinValue
    Private currentSessionName As String = ""
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    ''' <summary>
    ''' Shared encoding used by ParseFile to read replay files.
    ''' </summary>
    Public Shared MsgStringEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
    Private myIsConnected As Boolean = False

    ''' <summary>
    ''' Every run starts from the default one-sector track.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return {CreateDefaultWigeTrack()}
    End Function

    ''' <summary>
    ''' Socket data and database replay share one path, and each call is tagged with its socket id.
    ''' </summary>
    Public Overridable Function ProcessStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream, IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return GetMessages(streamData, socketID)
    End Function

    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        ' Clearing the start time lets the file's own STARTTIME, or the current time, set it
        ' instead of a value left over from an earlier run.
        mySessionStartTime = DateTime.MinValue

        Dim fileContent As String = ""
        ' The whole file is handled as one chunk, so GetStringToProcess splits it into its
        ' top-level nodes.
        fileContent = File.ReadAllText(aFilePath, MsgStringEncoding)
        Return GetMessagesForReplay(fileContent)
    End Function

    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 40000
        End Get
    End Property

    ''' <summary>
    ''' The raw message always comes first, even when the chunk is only buffered and yields nothing
    ''' else.
    ''' </summary>
    Private Function GetMessages(aString As String, socketId As String) As BaseTimingMessage()
        Dim result As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)()

        Dim curTime = DateTime.Now
        ' The chunk is recorded before stitching, so the raw log keeps exactly what arrived.
        result.Add(New RawTextMessage(curTime, aString, socketId))

        ' Returns "" while a node is still incomplete; the document is then empty and only the raw
        ' message is returned.
        aString = GetStringToProcess(aString)

        Dim doc As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument()
        doc.LoadHtml(aString)

        ' SESSION nodes go first, so a STARTTIME in this chunk is set before the TIME nodes
        ' compute session-relative times.
        Dim sessionNodes = doc.DocumentNode.Descendants("SESSION")
        ' Each node has its own Try, so a malformed node is logged and skipped without losing the
        ' rest of the chunk.
        For i As Integer = 0 To sessionNodes.Count - 1
            Try
                result.AddRange(HandleSessionNode(sessionNodes(i), curTime))
            Catch ex As Exception
                logger.Error(ex, "{2F12AD2E-2EB7-42BB-B692-CAD70CD3DD1C}", "Error processing <SESSION> message.")
            End Try
        Next

        Dim timeNodes = doc.DocumentNode.Descendants("TIME")
        For i As Integer = 0 To timeNodes.Count - 1
            Try
                Dim messageFromTimeNode As List(Of WigeTSMessageContainer) = HandleTimeNode(timeNodes(i))

                If messageFromTimeNode IsNot Nothing Then
                    Dim bareMessages As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
                    ' Containers are unwrapped in the order HandleTimeNode built them; their time
                    ' of day is not used for sorting here.
                    For Each messageContainer In messageFromTimeNode
                        bareMessages.Add(messageContainer.Message)
                    Next

                    result.AddRange(bareMessages)
                End If
            Catch ex As Exception
                logger.Error(ex, "{42105AD6-0AB8-4527-85C5-5DB7EDC005B8}", "Error processing <TIME> message.")
            End Try
        Next

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Converts the string to seconds and builds a DateTime; values of 86400 or more roll over to
    ''' the day after aStartTime. Example: 90061.5 gives 3661.5 after removing a day, so hours 1,
    ''' minutes 1, seconds 1 and ms 500 make 01:01:01.500 on the next day. At 172800 or more the
    ''' hour reaches 24, which the DateTime constructor rejects with an exception.
    ''' </summary>
    Public Function GetTimeOfDayFromString(aTimeOfDayString As String, aStartTime As DateTime) As DateTime
        Dim aTimeInSeconds = LapTimeStrings.ConvertTimeStringToDouble(aTimeOfDayString)

        If (aTimeInSeconds >= 86400) Then
            Dim timeOfDayWithoutFullDays As Double = aTimeInSeconds - 86400
            Dim hours As Integer = Math.Floor(timeOfDayWithoutFullDays / 3600)
            Dim minutes As Integer = Math.Floor((timeOfDayWithoutFullDays - hours * 3600) / 60)
            Dim seconds As Integer = Math.Floor(timeOfDayWithoutFullDays - hours * 3600 - minutes * 60)
            Dim ms As Integer = Math.Round((timeOfDayWithoutFullDays - hours * 3600 - minutes * 60 - seconds) * 1000)

            Dim nextDay As DateTime = aStartTime.Date.AddDays(1)
            Dim sessionStartTime = New DateTime(nextDay.Year, nextDay.Month, nextDay.Day, hours, minutes, seconds, ms)
            Return sessionStartTime
        Else
            Dim timeOfDayWithoutFullDays As Double = aTimeInSeconds
            Dim hours As Integer = Math.Floor(timeOfDayWithoutFullDays / 3600)
            Dim minutes As Integer = Math.Floor((timeOfDayWithoutFullDays - hours * 3600) / 60)
            Dim seconds As Integer = Math.Floor(timeOfDayWithoutFullDays - hours * 3600 - minutes * 60)
            Dim ms As Integer = Math.Round((timeOfDayWithoutFullDays - hours * 3600 - minutes * 60 - seconds) * 1000)
            ' Below one day the date of aStartTime is kept and only the time of day is replaced.
            Dim sessionStartTime = New DateTime(aStartTime.Year, aStartTime.Month, aStartTime.Day, hours, minutes, seconds, ms)
            Return sessionStartTime
        End If
    End Function

    ''' <summary>
    ''' WIGE sometimes sends incomplete messages. In this case, store the partial data and add it to the next chunk of data. At a certain point in time (if it never gets completed) throw away the ever-building string.
    ''' </summary>
    ''' <param name="aString"></param>
    ''' <returns></returns>
    Protected Function GetStringToProcess(aString As String) As String
        ' The buffered remainder of earlier chunks is prepended, so a node split across chunks is
        ' read as one.
        Dim completeString As String = lastMessage + aString
        ' Matches opening tags only, since the character after "<" must be a letter, which
        ' excludes closing tags; the first match decides which node is looked for.
        Dim matches As MatchCollection = Regex.Matches(completeString, "<[A-Za-z](.*?)>")

        If matches.Count > 0 Then
            ' Builds the closing tag by inserting a slash, so "<SESSION>" becomes "</SESSION>".
            Dim firstNodeTag = matches.Item(0).Value.Replace("<", "</")

            Dim index = completeString.IndexOf(firstNodeTag)

            ' Without the closing tag, up to five chunks are buffered; on the sixth consecutive
            ' call the buffer is dropped and only the new chunk is returned unstitched.
            If index = -1 Then
                If incompleteMessageCounter >= 5 Then
                    incompleteMessageCounter = 0
                    lastMessage = ""
                    Return aString
                Else
                    incompleteMessageCounter += 1
                    lastMessage += aString
                    Return ""
                End If
            Else
                incompleteMessageCounter = 0
                ' Takes the text from the first opening tag through the end of its closing tag;
                ' text before that tag is not part of this message.
                Dim messageToProcess As String = completeString.Substring(matches.Item(0).Index, index - matches.Item(0).Index + firstNodeTag.Length)

                If messageToProcess = "" Then
                    Return ""
                End If

                ' Removes every occurrence of the extracted message, leaving any leading text and
                ' the following nodes.
                Dim remainder As String = completeString.Replace(messageToProcess, "")

                If remainder = "" Then
                    lastMessage = ""

                    Return messageToProcess
                Else
                    ' The buffer is cleared before recursing, because the recursive call prepends
                    ' lastMessage again and would duplicate the text.
                    lastMessage = ""
                    ' The recursion extracts the next nodes; a trailing incomplete node is
                    ' buffered by that call and adds nothing to the returned text.
                    Return messageToProcess + GetStringToProcess(remainder)
                End If
            End If
        Else
            ' Text with no opening tag passes through unchanged, and the buffer is left as it was.
            Return aString
        End If

    End Function

    ''' <summary>
    ''' Replay version: the raw message has no socket id, and the current time taken after stitching
    ''' becomes the time of the session messages.
    ''' </summary>
    Private Function GetMessagesForReplay(aString As String) As BaseTimingMessage()
        Dim result As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)()

        result.Add(New RawTextMessage(aString))

        aString = GetStringToProcess(aString)

        Dim curTime = DateTime.Now

        Dim doc As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument()
        doc.LoadHtml(aString)

        Dim sessionNodes = doc.DocumentNode.Descendants("SESSION")
        For i As Integer = 0 To sessionNodes.Count - 1
            Try
                result.AddRange(HandleSessionNode(sessionNodes(i), curTime))
            Catch ex As Exception
                logger.Error(ex, "{2F12AD2E-2EB7-42BB-B692-CAD70CD3DD1C}", "Error processing <SESSION> message.")
            End Try
        Next

        Dim timeNodes = doc.DocumentNode.Descendants("TIME")
        For i As Integer = 0 To timeNodes.Count - 1
            Try
                Dim messageFromTimeNode As List(Of WigeTSMessageContainer) = HandleTimeNode(timeNodes(i))

                If messageFromTimeNode IsNot Nothing Then
                    Dim bareMessages As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
                    For Each messageContainer In messageFromTimeNode
                        bareMessages.Add(messageContainer.Message)
                    Next

                    result.AddRange(bareMessages)
                End If
            Catch ex As Exception
                logger.Error(ex, "{34535A6B-6681-454C-9AFB-74A7FFF912C4}", "Error processing <TIME> message.")
            End Try
        Next

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Returns true, if the time was updated, or false if not
    ''' </summary>
    ''' <param name="aTime">Timestamp</param>
    ''' <returns>True, if the last session time was updated. False otherwise</returns>
    Protected Function CheckAndUpdateLastSessionTime(aTime As Double) As Boolean
        ' Strictly greater, so an equal time returns False and leaves the value unchanged.
        If aTime > lastSessionTime Then
            lastSessionTime = aTime
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Pairs a message with its time of day in seconds so WigeTSMessageComparer can order it;
    ''' HandleTimeNode uses -1 for its placeholder competitor.
    ''' </summary>
    Protected Class WigeTSMessageContainer
        Private myTimeOfDay As Double

        Public ReadOnly Property TimeOfDay As Double
            Get
                Return myTimeOfDay
            End Get
        End Property

        Public Property Message As BaseTimingMessage

        Public Sub New(aTimeOfDay As Double, aMessage As BaseTimingMessage)
            myTimeOfDay = aTimeOfDay
            Me.Message = aMessage
        End Sub
    End Class

    ''' <summary>
    ''' Orders by time of day, then at equal times by type: heartbeat, sector crossing, basic
    ''' crossing, pit in, pit out, any other type, and session results last. For example, at 3600.0
    ''' a HeartbeatMessage x against a BasicTimeCrossingMessage y returns -1.
    ''' </summary>
    Private Class WigeTSMessageComparer
        Implements IComparer(Of WigeTSMessageContainer)

        Public Sub New()
        End Sub

        Public Function Compare(x As WigeTSMessageContainer, y As WigeTSMessageContainer) As Integer Implements IComparer(Of WigeTSMessageContainer).Compare
            Dim result As Integer = x.TimeOfDay.CompareTo(y.TimeOfDay)

            If (result = 0) Then
                ' Two messages of the same type at the same time compare as equal.
                If (x.Message.[GetType]() Is y.Message.[GetType]()) Then
                    Return 0
                Else
                    If (TypeOf (x.Message) Is HeartbeatMessage) Then
                        Return -1
                    End If

                    If (TypeOf (y.Message) Is HeartbeatMessage) Then
                        Return 1
                    End If

                    If (TypeOf (x.Message) Is AdvSectorTimeLineCrossing) Then
                        Return -1
                    End If

                    If (TypeOf (y.Message) Is AdvSectorTimeLineCrossing) Then
                        Return 1
                    End If

                    If (TypeOf (x.Message) Is BasicTimeCrossingMessage) Then
                        Return -1
                    End If

                    If (TypeOf (y.Message) Is BasicTimeCrossingMessage) Then
                        Return 1
                    End If

                    If (TypeOf (x.Message) Is PitInMessage) Then
                        Return -1
                    End If

                    If (TypeOf (y.Message) Is PitInMessage) Then
                        Return 1
                    End If

                    If (TypeOf (x.Message) Is PitOutMessage) Then
                        Return -1
                    End If

                    If (TypeOf (y.Message) Is PitOutMessage) Then
                        Return 1
                    End If

                    ' Unlike the earlier checks, the signs are reversed here so results updates
                    ' sort after every other type at the same time.
                    If (TypeOf (x.Message) Is SessionResultsUpdateMessage) Then
                        Return 1
                    End If

                    If (TypeOf (y.Message) Is SessionResultsUpdateMessage) Then
                        Return -1
                    End If

                    ' Two other types at the same time are ordered by their hash codes.
                    Return x.Message.GetHashCode().CompareTo(y.Message.GetHashCode())
                End If
            Else
                Return result
            End If
        End Function
    End Class

    ''' <summary>
    ''' TYPE, STNR and DAYTIME must be present; if one is missing, reading its text throws, and the
    ''' caller logs and skips the node.
    ''' </summary>
    Protected Overridable Function HandleTimeNode(aTimeNode As HtmlNode) As List(Of WigeTSMessageContainer)
        Dim type As String = aTimeNode.Descendants("TYPE")(0).InnerText.Trim()
        Dim carShortId As String = aTimeNode.Descendants("STNR")(0).InnerText.Trim()

        Dim resultList = New List(Of WigeTSMessageContainer)()
        ' Added first for each handled type, with placeholder class, team and model; its -1 time
        ' sorts it before everything else under the comparer.
        resultList.Add(New WigeTSMessageContainer(-1, New CompetitorMessage(carShortId, carShortId, 1, 11, "Unknown", "%^&*&^%", "%^&*&^%")))

        Dim currentTimeOfDay = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim())
        Dim currentTimeOfDayInSeconds = currentTimeOfDay
        ' The start time's hour, minute and second are subtracted; its date and milliseconds are
        ' ignored. Example: start 14:00:05 and DAYTIME 14:10:30.25 give 51030.25 − 50400 − 0 − 5 =
        ' 625.25 seconds. With no start time (MinValue) the result equals the time of day.
        Dim currentTimeWithoutHours As Double = currentTimeOfDayInSeconds - (GetSessionStartTime().Hour * 3600)
        Dim currentTimeWithoutMinutes As Double = currentTimeWithoutHours - (GetSessionStartTime().Minute * 60)
        Dim currentTimeWithoutSeconds As Double = currentTimeWithoutMinutes - GetSessionStartTime().Second

        ' IT3 and PF are both line crossings; PF sets the crossing's boolean flag and produces no
        ' results update.
        If type = "IT3" OrElse type = "PF" Then
            Dim lapTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("LAPTIME")(0).InnerText.Trim())

            ' A zero or negative lap time, or a crossing at or before the session start, adds no
            ' crossing messages but can still give a results update.
            If (lapTime > 0 AndAlso currentTimeWithoutSeconds > 0) Then
                'before sending the time line crossing, the heartbeat message must go out
                If (currentTimeWithoutSeconds > lastSessionTime) Then
                    Dim heartbeatMessage = New HeartbeatMessage(Enums.eTrackStatus.Green, -1, -1, currentTimeWithoutSeconds, currentTimeOfDayInSeconds)
                    resultList.Add(New WigeTSMessageContainer(currentTimeOfDay, heartbeatMessage))

                    lastSessionTime = currentTimeWithoutSeconds
                End If

                Dim timeLineMessage = New AdvSectorTimeLineCrossing(carShortId, "1", -1, lapTime, True, currentTimeWithoutSeconds, False)
                Dim timeCrossingMessage = New BasicTimeCrossingMessage(carShortId, lapTime, currentTimeWithoutSeconds, type = "PF", False)

                resultList.Add(New WigeTSMessageContainer(currentTimeOfDay, timeLineMessage))
                resultList.Add(New WigeTSMessageContainer(currentTimeOfDay, timeCrossingMessage))
            End If

            'generate a SessionResultsUpdateMessage
            Dim lap As Integer
            ' A non-numeric LAP skips the update; the best-time argument is Double.MaxValue.
            If (type <> "PF" AndAlso Integer.TryParse(aTimeNode.Descendants("LAP")(0).InnerText.Trim(), lap)) Then
                resultList.Add(New WigeTSMessageContainer(currentTimeOfDay, New SessionResultsUpdateMessage(True, carShortId, lap, Double.MaxValue, currentTimeWithoutSeconds)))
            End If

            Return resultList
        ElseIf type = "OU" Then
            ' Pit messages use the full time of day, not the session-relative time used by
            ' crossings.
            Dim pitOutMessage = New PitOutMessage(carShortId, -1, -1, currentTimeOfDay)
            resultList.Add(New WigeTSMessageContainer(currentTimeOfDay, pitOutMessage))

            Return resultList
        ElseIf type = "PT" Then
            Dim pitInMessage = New PitInMessage(carShortId, -1, currentTimeOfDay)
            resultList.Add(New WigeTSMessageContainer(currentTimeOfDay, pitInMessage))

            Return resultList
        Else
            ' Any other type returns Nothing, so it adds no messages.
            Return Nothing
        End If
    End Function


    Public Function GetSessionStartTime() As DateTime Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Resetting lastSessionTime lets heartbeats start again from the new start time.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As DateTime) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        lastSessionTime = 0
        mySessionStartTime = aNewTime
    End Sub

    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "HH:mm:ss.fff"
    End Function

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer

    Protected Sub SetSessionStartTime(aTimeString As String)
        ' A blank STARTTIME sets the current time only when no start time is known yet.
        If aTimeString IsNot Nothing AndAlso aTimeString.Trim() = "" AndAlso mySessionStartTime = DateTime.MinValue Then
            mySessionStartTime = DateTime.Now
            lastSessionTime = 0
            Exit Sub
        End If

        'dd.MM.yyyy HH:mm:ss
        Dim result As DateTime
        ' A valid "dd.MM.yyyy HH:mm:ss" value always replaces the start time, even one already
        ' set.
        If DateTime.TryParseExact(aTimeString, "dd.MM.yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result) Then
            mySessionStartTime = result
            lastSessionTime = 0
        Else
            ' An unparsable value falls back to the current time only when no start time is known.
            If mySessionStartTime = DateTime.MinValue Then
                mySessionStartTime = DateTime.Now
                lastSessionTime = 0
            End If
        End If
    End Sub

    Protected Overridable Sub HandleReset()
    End Sub

    Private Function HandleSessionNode(aSessionNode As HtmlNode, messageTime As DateTime) As List(Of BaseTimingMessage)
        Dim returnList = New List(Of BaseTimingMessage)()

        ' EVENT and SERIE are required; if either is missing the whole session node is logged and
        ' skipped.
        Dim trackName As String = aSessionNode.Descendants("EVENT")(0).InnerText.Trim()

        Dim serie As String = aSessionNode.Descendants("SERIE")(0).InnerText.Trim()

        ' The event name joins the track and series with " - ".
        Dim eventMessage As EventMessage = New EventMessage(trackName + " - " + serie, messageTime)
        returnList.Add(eventMessage)

        'SessionStarttime
        If aSessionNode.Descendants("STARTTIME") IsNot Nothing AndAlso aSessionNode.Descendants("STARTTIME").Count > 0 Then
            Dim startTimeString As String = aSessionNode.Descendants("STARTTIME")(0).InnerText.Trim()
            SetSessionStartTime(startTimeString)
        End If

        'Fill sessionType
        Dim sessionTypeString As String = ""
        If aSessionNode.Descendants("TYPE") IsNot Nothing AndAlso aSessionNode.Descendants("TYPE").Count > 0 Then
            sessionTypeString = aSessionNode.Descendants("TYPE")(0).InnerText.Trim()
        End If

        'Fill SessionName
        Dim sessionNameString As String = ""
        If aSessionNode.Descendants("SESSIONNAME") IsNot Nothing AndAlso aSessionNode.Descendants("SESSIONNAME").Count > 0 Then
            sessionNameString = aSessionNode.Descendants("SESSIONNAME")(0).InnerText.Trim()
        End If

        ' Session id precedence: SESSIONNAME, then the configured Session ID, then SESSIONNR, else
        ' "".
        Dim finalSessionId As String = ""
        If Not String.IsNullOrWhiteSpace(sessionNameString) Then
            finalSessionId = sessionNameString
        ElseIf Not String.IsNullOrWhiteSpace(mySessionID) Then
            finalSessionId = mySessionID
        ElseIf aSessionNode.Descendants("SESSIONNR") IsNot Nothing AndAlso aSessionNode.Descendants("SESSIONNR").Count > 0 Then
            finalSessionId = aSessionNode.Descendants("SESSIONNR")(0).InnerText.Trim()
        End If

        Dim sessionType = ParseSessionType(sessionTypeString)
        mySessionType = sessionType

        ' A new id clears the seen counts, car information and time-of-day minimum, then calls the
        ' HandleReset hook; an empty id on the first session matches the initial "" and triggers
        ' no reset.
        If currentSessionName <> finalSessionId Then
            currentSessionName = finalSessionId
            myMinTimeOfDay = DateTime.MaxValue
            myCountHashset.Clear()
            myCarInformations.Clear()
            HandleReset()
        End If

        Dim sessionInfoMessage As SessionInfoMessage = New SessionInfoMessage(finalSessionId, finalSessionId, sessionType, Me, messageTime)
        returnList.Add(sessionInfoMessage)

        ' Heartbeat with unknown track status and -1 for every time.
        returnList.Add(New HeartbeatMessage(Enums.eTrackStatus.Unknown, -1, -1, -1, -1))

        returnList.AddRange(HandleDriverNodes(aSessionNode))

        Return returnList
    End Function

    Private Function ParseSessionType(sessionTypeStr As String) As Enums.eSessionType
        ' Comparison ignores case and surrounding spaces; several types, including qualifying and
        ' test, map to Practice, and anything unrecognised, including "", maps to Unknown.
        Dim normalized As String = sessionTypeStr.Trim().ToUpperInvariant()

        If normalized = "QUALIFY" OrElse normalized = "QUALIFYING" OrElse normalized = "WARMUP" OrElse normalized = "TEST" OrElse normalized = "OTHER" OrElse normalized = "PRACTICE" Then
            Return Enums.eSessionType.Practice
        ElseIf normalized = "RACE" Then
            Return Enums.eSessionType.Race
        Else
            Return Enums.eSessionType.Unknown
        End If
    End Function

    Private Function HandleDriverNodes(aSessionNode As HtmlNode) As List(Of BaseTimingMessage)
        ' Each DRIVER node describes one car, identified by its STNR.
        Dim driverNodes = aSessionNode.Descendants("DRIVER")
        Dim messages = New List(Of BaseTimingMessage)()

        For i As Integer = 0 To driverNodes.Count - 1
            Try
                Dim driverNode = driverNodes(i)
                'There is no id, take the shortId for now
                Dim carId As String = driverNode.Descendants("STNR")(0).InnerText.Trim()
                Dim className As String = "Unknown"

                If driverNode.Descendants("CLASS") IsNot Nothing AndAlso driverNode.Descendants("CLASS").Count > 0 AndAlso driverNode.Descendants("CLASS")(0) IsNot Nothing Then
                    className = driverNode.Descendants("CLASS")(0).InnerText.Trim()
                End If

                Dim team As String = "%^&*&^%"
                If driverNode.Descendants("ENTRANT") IsNot Nothing AndAlso driverNode.Descendants("ENTRANT").Count > 0 Then
                    team = driverNode.Descendants("ENTRANT")(0).InnerText.Trim()
                End If

                Dim model As String = "%^&*&^%"
                If driverNode.Descendants("CAR") IsNot Nothing AndAlso driverNode.Descendants("CAR").Count > 0 Then
                    model = driverNode.Descendants("CAR")(0).InnerText.Trim()
                End If

                ' A class message is added for each driver node, so a class shared by several cars
                ' is sent more than once.
                messages.Add(New ClassInformationMessage(className, className))
                ' Empty class, team or model texts are replaced by the same defaults used when the
                ' tag is missing.
                messages.Add(New CompetitorMessage(carId, carId, 1, 11, CStr(IIf(className = "", "Unknown", className)), CStr(IIf(team = "", "%^&*&^%", team)), CStr(IIf(model = "", "%^&*&^%", model))))
                ' Driver slots 1 to 4 use the tag suffixes "", "2", "3" and "4"; only slot 1 is
                ' marked as the primary driver.
                HandleDriverTag(driverNode, "", 1, carId, messages)
                HandleDriverTag(driverNode, "2", 2, carId, messages)
                HandleDriverTag(driverNode, "3", 3, carId, messages)
                HandleDriverTag(driverNode, "4", 4, carId, messages)

            Catch ex As Exception
                logger.Error(ex, "{32E27B5A-D763-48CB-AD8D-686223ACB5CD}", "Error parsing <DRIVER> message: ")
            End Try

        Next

        ' Each parsed driver node adds at least two messages, so one successful node is enough to
        ' stop the driver request timer.
        If messages.Count > 1 Then
            myDriverMessageReceived = True
        End If

        Return messages
    End Function

    Private Sub HandleDriverTag(aCarNode As HtmlNode, aNumberStringToAppend As String, aDriverNumber As Integer, aCarId As String, aListOfMessage As List(Of BaseTimingMessage))
        ' The placeholder name is only kept when NAME is present but empty; without a NAME tag
        ' nothing is added.
        Dim name As String = "%^&*&^%"
        If aCarNode.Descendants($"NAME{aNumberStringToAppend}") IsNot Nothing AndAlso aCarNode.Descendants($"NAME{aNumberStringToAppend}").Count > 0 Then
            Dim firstName As String = ""

            If aCarNode.Descendants($"FIRSTNAME{aNumberStringToAppend}") IsNot Nothing AndAlso aCarNode.Descendants($"FIRSTNAME{aNumberStringToAppend}").Count > 0 Then
                firstName = aCarNode.Descendants($"FIRSTNAME{aNumberStringToAppend}")(0).InnerText.Trim()
            End If

            ' With a FIRSTNAME the name is "first last"; otherwise NAME alone.
            If firstName <> "" Then
                name = firstName & " " & aCarNode.Descendants($"NAME{aNumberStringToAppend}")(0).InnerText.Trim()
            Else
                name = aCarNode.Descendants($"NAME{aNumberStringToAppend}")(0).InnerText.Trim()
            End If

            aListOfMessage.Add(New DriverMessage("", name, aCarId, aDriverNumber = 1))

            ' Cars are found by a linear search on CarId and created on their first driver.
            Dim wigeCarInfo = myCarInformations.FirstOrDefault(Function(x) x.CarId = aCarId)

            If wigeCarInfo Is Nothing Then
                wigeCarInfo = New WigeCarInformation(aCarId)
                myCarInformations.Add(wigeCarInfo)
            End If

            ' A repeated driver list overwrites the name stored for each slot.
            If wigeCarInfo.DriverLookup.ContainsKey(aDriverNumber) Then
                wigeCarInfo.DriverLookup(aDriverNumber) = name
            Else
                wigeCarInfo.DriverLookup.Add(aDriverNumber, name)
            End If
        End If
    End Sub

    Protected Overridable Function CreateDefaultWigeTrack() As AdvTrackInformationMessage
        ' One sector whose length value 1000 matches the track length passed below.
        Dim dummySectorInfo As DataContainers.SectorInfo = New DataContainers.SectorInfo("S1", "1", "1", 1000, True, True)
        Dim listOfSectorInfos As List(Of DataContainers.SectorInfo) = New List(Of DataContainers.SectorInfo)()
        listOfSectorInfos.Add(dummySectorInfo)

        Return New AdvTrackInformationMessage(listOfSectorInfos, New List(Of DataContainers.SectorInfo), New List(Of DataContainers.SectorInfo), New List(Of DataContainers.SpeedTrapInfo), New List(Of DataContainers.SectorInfo), "Default WIGE Track", 1000, 1, "1", False)
    End Function

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
        myIsConnected = True
        ' The request is sent once right away, and the timer handles the retries.
        AskForDriverMessage()
        ' An earlier timer is disposed before being replaced, so only one retry timer is active.
        myDriverRequestTimer?.Dispose()
        ' Built with the callback-only constructor, so the timer passes itself as state;
        ' HandleTimerTick uses that to ignore ticks from a replaced timer.
        myDriverRequestTimer = New Threading.Timer(AddressOf HandleTimerTick)
        ' One-shot: fires once after 30000 ms, and HandleTimerTick decides whether to re-arm.
        myDriverRequestTimer.Change(DRIVER_REQUEST_TIMER_DURATION, Threading.Timeout.Infinite)
    End Sub

    Private Sub AskForDriverMessage()
        Try
            ' Sending happens in the event handlers, so their socket errors surface here and are
            ' only logged.
            RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(New String() {"<DRIVERS>"}))
            logger.Info("{B2D9EACD-E0A3-46BC-B961-A698DEA088F8}", "Driver request sent to WIGE server.")
        Catch ex As Net.Sockets.SocketException
            logger.Error(ex, "{2A9E0FAC-AAF0-4599-B304-DB3B30115C06}", "Socket error sending <DRIVERS> request to WIGE server.")
        Catch ex As Exception
            logger.Error(ex, "{789B6340-E23D-4E31-81A8-2BEF8A95BFDB}", "Error sending <DRIVERS> request to WIGE server.")
        End Try
    End Sub

    Private Sub HandleTimerTick(state As Object)
        If state IsNot myDriverRequestTimer Then
            Exit Sub
        End If

        ' Once driver data has arrived the timer is disposed and no more requests are sent.
        If myDriverMessageReceived Then
            myDriverRequestTimer.Dispose()
            myDriverRequestTimer = Nothing
            Exit Sub
        End If

        AskForDriverMessage()

        ' Re-armed only while connected; after HandleSocketConnectionEnded the next tick sends one
        ' last request and disposes the timer.
        If myIsConnected Then
            myDriverRequestTimer.Change(DRIVER_REQUEST_TIMER_DURATION, Threading.Timeout.Infinite)
        Else
            myDriverRequestTimer.Dispose()
            myDriverRequestTimer = Nothing
        End If
    End Sub

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded
        myIsConnected = False
    End Sub

    ''' <summary>
    ''' Returns the index of the first basic or sector line crossing, or 0 when there is none, which
    ''' is the same as starting from the beginning.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        For i As Integer = 0 To completeMessageList.Count - 1
            If TypeOf completeMessageList(i) Is BasicTimeCrossingMessage OrElse TypeOf completeMessageList(i) Is AdvSectorTimeLineCrossing Then
                Return i
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Driver names for one car, keyed by driver slot 1 to 4.
    ''' </summary>
    Protected Class WigeCarInformation

        Public Sub New(carId As String)
            Me.CarId = carId
        End Sub

        Public Property CarId As String
        Public Property DriverLookup As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    End Class
End Class
