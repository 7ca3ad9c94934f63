' Turns Al Kamel Premium entry items into class, competitor and driver messages, and runs the live
' session protocol: logging in, joining channels, pinging on a timer and reacting to error
' replies. A login reply sets the heartbeat interval, starts a one-shot heartbeat timer and sends
' a ping plus one channel line per wanted channel; each timer tick pings and rearms the timer
' until myStopTimer is set. Every outgoing line is colon-separated text ending in CRLF and leaves
' through the SendDataToServer event, not a direct write. Entry handling shares the myCars list
' with the rest of the class, creating a car on first sight and recording its drivers so later
' current-driver numbers resolve to names. Replay support parses text files line by line and finds
' where crossings start in a stored message list, while nested classes hold per-car pit and lap
' state, micro sector and track limit records, and time-ordered message groups.
Imports System.Text.RegularExpressions
Imports BrivoVik.Core.CS.Utilities
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions
Imports GalveZa.Core.Definitions
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser
    Implements IConfigurableSSLMessageParser

    ''' <summary>
    ''' Builds the messages for one entry in a fixed order: an optional ClassInformationMessage,
    ''' then one CompetitorMessage, then a DriverMessage per valid driver, then an optional
    ''' current-driver DriverMessage. An entry without "number" yields an empty array and creates no
    ''' car.
    ''' </summary>
    Private Function HandleEntryItem(ByVal aName As String, ByVal anObject As JObject) As BaseTimingMessage()
        Dim messages As New List(Of BaseTimingMessage)
        ' Team and vehicle keep this fixed marker value unless the entry supplies the field, so
        ' the competitor message always gets a non-null string.
        Dim teamName As String = "%^&*&^%"
        Dim vehicleName As String = "%^&*&^%"
        Dim className As String = myDefaultCategoryName

        If Not MessageHasRequiredFields(anObject, New String() {"number"}) Then
            Return messages.ToArray()
        End If

        Dim carNumber As String = CStr(anObject("number"))
        If anObject("team") IsNot Nothing Then
            teamName = CStr(anObject("team"))
        End If
        If anObject("vehicle") IsNot Nothing Then
            vehicleName = CStr(anObject("vehicle"))
        End If
        If anObject("class") IsNot Nothing Then
            className = CStr(anObject("class"))
        End If
        ' With _combineGTD on, "GTDPRO" entries are reported as "GTD" so both land in one
        ' category; the comparison is case-sensitive.
        If _combineGTD AndAlso className = "GTDPRO" Then
            className = "GTD"
        End If

        If _addGroupToCategory AndAlso anObject("group") IsNot Nothing Then
            Dim groupName As String = anObject("group").ToString().Trim()
            ' The pattern accepts a group such as "Pro-Am", "ProAm", "P/A", "P A" or "PA" in any
            ' case. Example: class "GTD" with group "Pro-Am" becomes "GTD PA" before the alias
            ' lookup.
            If Not String.IsNullOrEmpty(groupName) AndAlso Regex.IsMatch(groupName, "^P(ro)?[\/\- ]?A(m)?$", RegexOptions.IgnoreCase) Then
                className &= " PA"
            End If
        End If

        Dim categoryDescription As String = "Unknown"
        ' A class of "Unknown" skips the alias lookup and sends no class message, so the
        ' competitor and car carry the literal "Unknown".
        If className <> "Unknown" Then
            categoryDescription = myCategoryAlias.GetCategoryDescription(className, className)
            Dim classMessage As New ClassInformationMessage(categoryDescription, categoryDescription)
            messages.Add(classMessage)
        End If

        ' Cars are matched on the raw entry number. An existing car keeps the class description it
        ' was created with, even if this entry reports a different class.
        Dim car As AlKamelPremimumCar = myCars.FirstOrDefault(Function(x) x.CarID = carNumber)
        If car Is Nothing Then
            car = New AlKamelPremimumCar(carNumber, categoryDescription)
            myCars.Add(car)
        End If

        Dim isCompetitorAdded As Boolean = False
        ' Drivers are read only from a keyed JSON object; an array or scalar "drivers" value is
        ' skipped and the competitor is still sent further down.
        If anObject("drivers") IsNot Nothing AndAlso TypeOf anObject("drivers") Is JObject Then
            Dim drivers As JObject = DirectCast(anObject("drivers"), JObject)
            For Each driverProperty As JProperty In drivers.Properties()
                If driverProperty.Value IsNot Nothing AndAlso TypeOf driverProperty.Value Is JObject Then
                    Dim driverObject As JObject = DirectCast(driverProperty.Value, JObject)
                    If MessageHasRequiredFields(driverObject, New String() {"lastName", "firstName", "number"}) Then
                        ' The driver's own "number" becomes the key in the car's driver
                        ' dictionary, which is what "currentDriver" is later looked up against.
                        Dim driverNumber As Integer = CInt(driverObject("number"))
                        Dim driverName As String = driverObject("firstName").ToString() & " " & driverObject("lastName").ToString()
                        Dim license As String = ""
                        If driverObject("license") IsNot Nothing Then
                            license = driverObject("license").ToString()
                            ' Single-letter grades p, g, s and b are expanded in any case; any
                            ' other license text passes through unchanged.
                            Select Case license.ToLower()
                                Case "p"
                                    license = "Platinum"
                                Case "g"
                                    license = "Gold"
                                Case "s"
                                    license = "Silver"
                                Case "b"
                                    license = "Bronze"
                            End Select
                        End If

                        If Not String.IsNullOrEmpty(driverName) Then
                            ' The driver is added before the competitor message is built, so for a
                            ' FormulaE car FullCarID already includes the first driver's suffix.
                            car.AddDriver(driverNumber, driverName)
                            ' The competitor is emitted only once, just before the first driver
                            ' message, so downstream code sees the competitor before its drivers.
                            If Not isCompetitorAdded Then
                                Dim competitor As New CompetitorMessage(car.FullCarID, car.FullCarID, 0, 0, categoryDescription, teamName, vehicleName)
                                messages.Add(competitor)
                                isCompetitorAdded = True
                            End If
                            Dim driver As New DriverMessage("", driverName, car.FullCarID, license, False)
                            messages.Add(driver)
                        End If
                    End If
                End If
            Next
        End If

        ' Fallback for entries with no usable driver, so every entry with a number still produces
        ' exactly one CompetitorMessage.
        If Not isCompetitorAdded Then
            Dim competitor As New CompetitorMessage(car.FullCarID, car.FullCarID, 0, 0, categoryDescription, teamName, vehicleName)
            messages.Add(competitor)
            isCompetitorAdded = True
        End If

        If anObject("currentDriver") IsNot Nothing Then
            ' Resolves the current driver through the dictionary filled above or by earlier entry
            ' items; an unknown number gives an empty name and no message.
            Dim currentDriverName As String = car.GetDriverName(CInt(anObject("currentDriver")))
            If Not String.IsNullOrEmpty(currentDriverName) Then
                messages.Add(New DriverMessage("", currentDriverName, car.FullCarID, True))
            End If
        End If

        Return messages.ToArray()
    End Function

    ''' <summary>
    ''' Returns False at the first key whose indexer yields Nothing; a present key with an empty
    ''' string still counts as present. An empty field list returns True.
    ''' </summary>
    Protected Function MessageHasRequiredFields(ByVal ajObj As JObject, ByVal ParamArray aFields As String()) As Boolean
        For Each field As String In aFields
            If ajObj(field) Is Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' A reply that fails to deserialize, or has a pingRate that is not a non-negative integer, is
    ''' ignored, so no timer starts and no channels are joined.
    ''' </summary>
    Private Sub HandleLoginReply(ByVal aJsonString As String)
        Dim reply As AlKamelLoginReplyMessage = GetObjectFromJsonMessage(Of AlKamelLoginReplyMessage)(aJsonString)
        If reply IsNot Nothing Then
            Dim pingRate As Integer = -1
            If Integer.TryParse(reply.pingRate, pingRate) AndAlso pingRate >= 0 Then
                ' Pings one second before the server's rate, with a floor of one second. Example:
                ' pingRate "30" gives (30 - 1) * 1000 = 29000 ms; "0" or "1" both give 1000 ms.
                myHeartbeatInterval = Math.Max(pingRate - 1, 1) * 1000
                If myHeartbeatTimer Is Nothing Then
                    ' One-shot timer with the heartbeat interval as due time and no period. HandleHeartbeatTimer
                    ' rearms it after each ping. A repeated login reply reuses the existing timer.
                    myHeartbeatTimer = New System.Threading.Timer(AddressOf HandleHeartbeatTimer, Nothing, myHeartbeatInterval, -1)
                End If
                ' Joining happens only after a valid login reply, and each repeated reply sends
                ' the full set of JOIN lines again.
                ManageAllLiveMessages("JOIN")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every error is logged, but the three listed reasons are only logged and never raised as
    ''' ErrorReceivedFromTSServer.
    ''' </summary>
    Private Sub HandleErrorReply(ByVal aJsonString As String, ByVal socketID As String)
        Dim reply As AlKamelErrorReplyMessage = GetObjectFromJsonMessage(Of AlKamelErrorReplyMessage)(aJsonString)
        If reply IsNot Nothing Then
            Dim errorText As String = reply.reason & ": " & reply.advice
            logger.InfoExt("{C6460674-ED93-4EC9-9086-D44C4B443F80}", String.Format("Al Kamel Premium error message: {0}", errorText))
            If reply.reason <> "Unknown command" AndAlso reply.reason <> "Unknown channel" AndAlso reply.reason <> "Channel already joined" Then
                RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs(errorText, socketID))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Rearming happens after the ping is sent, so the next ping
    ''' comes one interval after this one; once myStopTimer is set the timer is not rearmed and
    ''' pinging stops.
    ''' </summary>
    Private Sub HandleHeartbeatTimer(ByVal state As Object)
        If Not myStopTimer Then
            SendPingCommand()
            myHeartbeatTimer.Change(myHeartbeatInterval, -1)
        End If
    End Sub

    ''' <summary>
    ''' Drops everything up to and including each of the first N occurrences. Example: "a:b:c:d"
    ''' with ":" and 2 gives "c:d". If fewer occurrences exist, the result is the text after the
    ''' last one found; a count of zero or less returns the input unchanged.
    ''' </summary>
    Private Function RemoveFirstNOccurences(ByVal anInputString As String, ByVal aCharacter As String, ByVal aCountToRemove As Integer) As String
        For i As Integer = 0 To aCountToRemove - 1
            Dim position As Integer = anInputString.IndexOf(aCharacter)
            If position >= 0 Then
                anInputString = anInputString.Remove(0, position + 1)
            End If
        Next
        Return anInputString
    End Function

    Private Sub SendLoginMessage()
        Dim loginMessage As New AlKamelLoginMessage() With {.user = myUsername, .password = myPassword}
        ' Wire format is "LOGIN:::" followed by the JSON object and CRLF.
        Dim data As String = "LOGIN:::" & GetJsonStringFromMessage(loginMessage) & vbCrLf
        RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(data))
    End Sub

    Private Sub SendChannelMessage(ByVal action As String, ByVal aChannelName As String)
        ' Example: action "JOIN" and channel "weather" produce "JOIN::weather:" followed by CRLF.
        Dim data As String = action & "::" & aChannelName & ":" & vbCrLf
        RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(data))
    End Sub

    Private Sub SendPingCommand()
        ' The counter is sent before it is incremented, so the first ping carries 0 and each later
        ' ping is one higher.
        Dim data As String = String.Format("PING:{0}::", _pingCounter) & vbCrLf
        RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(data))
        _pingCounter += 1
    End Sub

    ''' <summary>
    ''' Always sends a ping first, then one channel line per channel. Full timing uses the single
    ''' "timing" channel; otherwise the session sub-channels are listed one by one.
    ''' </summary>
    Private Sub ManageAllLiveMessages(ByVal action As String)
        SendPingCommand()
        If myIsFullTimingRequired Then
            SendChannelMessage(action, "timing")
        Else
            SendChannelMessage(action, "timing.session.info")
            SendChannelMessage(action, "timing.session.status")
            SendChannelMessage(action, "timing.session.classes")
            SendChannelMessage(action, "timing.session.entry")
            SendChannelMessage(action, "timing.session.track")
            SendChannelMessage(action, "timing.session.trackLimits")
            SendChannelMessage(action, "timing.session.standings.overall.finishLine")
            SendChannelMessage(action, "timing.session.standings.overall.active")
            SendChannelMessage(action, "timing.session.standings.overall.participantDetails")
            SendChannelMessage(action, "timing.session.standings.byClass.finishLine")
            SendChannelMessage(action, "timing.session.standings.byClass.active")
            ' Flags and analysis are requested only while history reading is enabled and no timing
            ' message has arrived yet.
            If myReadHistoryMode > eReadHistory.None AndAlso Not myHasReceivedTimingMessage Then
                SendChannelMessage(action, "timing.session.flags")
                SendChannelMessage(action, "timing.analysis")
            End If
            SendChannelMessage(action, "timing.liveEvents")
        End If
        SendChannelMessage(action, "signalling")
        SendChannelMessage(action, "raceControl")
        SendChannelMessage(action, "weather")
        ' "no" subscribes to no GPS channel and "both" to gps and rgps; any other value is sent as
        ' the channel name exactly as configured, since ToLower is used only for the comparison.
        If myGPSType.ToLower() <> "no" Then
            If myGPSType.ToLower() = "both" Then
                SendChannelMessage(action, "gps")
                SendChannelMessage(action, "rgps")
            Else
                SendChannelMessage(action, myGPSType)
            End If
        End If
        SendChannelMessage(action, "telemEvent")
        SendChannelMessage(action, "attackMode")
        If mySubscribeToFiaWEC Then
            SendChannelMessage(action, "FiaWEC")
        End If
        If mySubscribeToX2 Then
            SendChannelMessage(action, "x2")
        End If
        If mySubscribeToTyres Then
            SendChannelMessage(action, "tyres")
        End If
    End Sub

    Private Function GetJsonStringFromMessage(ByVal anObject As Object) As String
        Return JsonConvert.SerializeObject(anObject, myJsonSerializationOptions)
    End Function

    ''' <summary>
    ''' Any deserialization exception is swallowed and the default of T is returned, which is why
    ''' callers check for Nothing.
    ''' </summary>
    Private Function GetObjectFromJsonMessage(Of T)(ByVal aJsonString As String) As T
        Dim result As T
        Try
            result = JsonConvert.DeserializeObject(Of T)(aJsonString)
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the index of the first time-line, sector or speed-trap crossing. Returns Count when
    ''' the list has none, and 0 for an empty list; any exception returns the index reached so far.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(ByVal aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim index As Integer = 0
        Try
            Do While index < aRawMessageList.Count AndAlso Not (TypeOf aRawMessageList(index) Is BasicTimeCrossingMessage Or TypeOf aRawMessageList(index) Is AdvSectorTimeLineCrossing Or TypeOf aRawMessageList(index) Is SpeedTrapCrossingMessage)
                index += 1
            Loop
        Catch ex As Exception
        End Try
        Return index
    End Function

    ''' <summary>
    ''' Every non-empty line yields a RawTextMessage holding the gzipped text, followed by whatever
    ''' HandleRawMessage parses from the plain text. All messages are stamped with the current time
    ''' at parse time, not a time from the file.
    ''' </summary>
    Public Function ParseFile(ByVal aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        myIsFileReplay = True
        Dim messages As New List(Of BaseTimingMessage)
        For Each line As String In IO.File.ReadAllLines(aFilePath)
            Dim plainText As String = line
            If Not String.IsNullOrEmpty(line) Then
                Dim compressedText As String
                ' Protocol lines are stored gzipped with CRLF added back, because ReadAllLines
                ' strips the line ending.
                If line.StartsWith("JSON") OrElse line.StartsWith("ACK") OrElse line.StartsWith("LOGIN") OrElse line.StartsWith("JOIN") OrElse line.StartsWith("ERROR") Then
                    plainText = line
                    compressedText = Compression.GetGzippedString(line & vbCrLf)
                ElseIf line.StartsWith("{") Then
                    plainText = line
                    compressedText = Compression.GetGzippedString(line)
                Else
                    plainText = Compression.GetUnGzippedString(line)
                    compressedText = line
                End If
                Dim timeStamp As DateTime = DateTime.Now
                messages.Add(New RawTextMessage(timeStamp, compressedText))
                ' Replayed lines are parsed as if they came from socket "1".
                messages.AddRange(HandleRawMessage(plainText, timeStamp, "1"))
            End If
        Next
        Return messages.ToArray()
    End Function

    ''' <summary>
    ''' One track limit record per participant and name; the HashSet keeps each affected lap number
    ''' only once.
    ''' </summary>
    Private Class TrackLimitEntry
        Public Participant As String
        Public Name As String
        Public Time As Long
        Public AffectedLaps As New HashSet(Of Integer)
        Public EmittedIndex As Integer
    End Class

    ''' <summary>
    ''' Track limit warning as received, with its affected laps kept as the raw JSON object and
    ''' IsNull set separately.
    ''' </summary>
    Private Class TrackLimitWarning
        Public Index As String
        Public IsNull As Boolean
        Public Participant As String
        Public Time As Long
        Public Name As String
        Public AffectedLaps As JObject
    End Class

    ''' <summary>
    ''' A named micro sector bounded by a start loop name and an end loop name; the end loop name is
    ''' the one Loop1Triggers compares.
    ''' </summary>
    Private Class MicroSectorDefinition
        Public Sub New(ByVal aSectorName As String, ByVal aSectorStartLine As String, ByVal aSectorEndLine As String)
            Me.SectorName = aSectorName
            Me.SectorStartLine = aSectorStartLine
            Me.SectorEndLine = aSectorEndLine
        End Sub

        Public Property SectorName As String
        Public Property SectorStartLine As String
        Public Property SectorEndLine As String

        ''' <summary>
        ''' A crossing of the given loop ends this micro sector.
        ''' </summary>
        Public Function Loop1Triggers(ByVal aLoopName As String) As Boolean
            Return SectorEndLine = aLoopName
        End Function
    End Class

    ''' <summary>
    ''' Per-car state shared across messages: pit status, lap and sector progress, crossing times,
    ''' drivers and the last GPS point.
    ''' </summary>
    Private Class AlKamelPremimumCar

        ''' <summary>
        ''' Entering the pits discards sector messages held for the pit-out, but does not reset the
        ''' start-finish flag.
        ''' </summary>
        Public Sub SetPitIn()
            _isInPits = True
            PendingSectorMessagesForPitOut.Clear()
        End Sub

        ''' <summary>
        ''' Leaving the pits clears the start-finish flag, so a later pit visit starts unblocked.
        ''' </summary>
        Public Sub SetPitOut()
            _isInPits = False
            _hasReceivedSFInPits = False
        End Sub

        ''' <summary>
        ''' A start-finish crossing is recorded only while the car is in the pits; crossings on
        ''' track leave the flag untouched.
        ''' </summary>
        Public Sub HandleSFCrossing()
            If _isInPits Then
                _hasReceivedSFInPits = True
            End If
        End Sub

        ''' <summary>
        ''' True from the first start-finish crossing recorded in the pits until SetPitOut.
        ''' </summary>
        Public Function IsSFBlockedByInPitsThrottle() As Boolean
            Return _isInPits AndAlso _hasReceivedSFInPits
        End Function

        Public ReadOnly Property IsInPits() As Boolean
            Get
                Return _isInPits
            End Get
        End Property
        Private _isInPits As Boolean = False

        Public ReadOnly Property HasReceivedSFInPits() As Boolean
            Get
                Return _hasReceivedSFInPits
            End Get
        End Property

        Private _hasReceivedSFInPits As Boolean = False

        Public ReadOnly Property PendingSectorMessagesForPitOut() As List(Of BaseTimingMessage)
            Get
                Return _PendingSectorMessagesForPitOut
            End Get
        End Property
        Private _PendingSectorMessagesForPitOut As New List(Of BaseTimingMessage)

        Public Property CarID() As String
            Get
                Return _CarID
            End Get
            Set(ByVal value As String)
                _CarID = value
            End Set
        End Property
        Private _CarID As String

        Public Property CurrentLapNumber() As Int32
            Get
                Return _CurrentLapNumber
            End Get
            Set(ByVal value As Int32)
                _CurrentLapNumber = value
            End Set
        End Property
        Private _CurrentLapNumber As Int32

        Public Property LastSectorId() As Int32
            Get
                Return _LastSectorId
            End Get
            Set(ByVal value As Int32)
                _LastSectorId = value
            End Set
        End Property
        Private _LastSectorId As Int32

        Public Property LastLapNumberFromAnalysis() As Int32
            Get
                Return _LastLapNumberFromAnalysis
            End Get
            Set(ByVal value As Int32)
                _LastLapNumberFromAnalysis = value
            End Set
        End Property
        Private _LastLapNumberFromAnalysis As Int32

        Public Property LastCrossingTimeOfDay() As Int64
            Get
                Return _LastCrossingTimeOfDay
            End Get
            Set(ByVal value As Int64)
                _LastCrossingTimeOfDay = value
            End Set
        End Property
        Private _LastCrossingTimeOfDay As Int64

        Public Property LastSFCrossingTimeOfDay() As Int64
            Get
                Return _LastSFCrossingTimeOfDay
            End Get
            Set(ByVal value As Int64)
                _LastSFCrossingTimeOfDay = value
            End Set
        End Property
        Private _LastSFCrossingTimeOfDay As Int64

        ''' <summary>
        ''' For a FormulaE car with at least one driver, the ID is the car number, "_" and the short
        ''' name of the dictionary's first enumerated driver, for example "5_" plus that short name;
        ''' otherwise it is the plain car number.
        ''' </summary>
        Public ReadOnly Property FullCarID() As String
            Get
                Dim myFullCarID As String
                If (ClassID = "FormulaE" AndAlso myDriverIDDictionary.Count > 0) Then
                    myFullCarID = GetNewCarNumber(CarID, myDriverIDDictionary.First.Value)
                Else
                    myFullCarID = CarID
                End If
                Return myFullCarID
            End Get
        End Property

        Public Property ClassID() As String
            Get
                Return _ClassID
            End Get
            Set(ByVal value As String)
                _ClassID = value
            End Set
        End Property
        Private _ClassID As String
        Private myDriverIDDictionary As Dictionary(Of Int32, String) = New Dictionary(Of Int32, String)

        Public Property LastPitOutTime() As Double
            Get
                Return _LastPitOutTime
            End Get
            Set(ByVal value As Double)
                _LastPitOutTime = value
            End Set
        End Property
        ''' <summary>
        ''' Starts at Double.MaxValue until a pit-out time is stored.
        ''' </summary>
        Private _LastPitOutTime As Double = Double.MaxValue

        Public Sub New(ByVal aCarID As String, ByVal aClassID As String)
            Me.CarID = aCarID
            Me.ClassID = aClassID
        End Sub

        ''' <summary>
        ''' A repeated driver number replaces the stored name instead of adding a second entry.
        ''' </summary>
        Public Sub AddDriver(ByVal aDriverID As Int32, ByVal aDriverName As String)
            If (myDriverIDDictionary.ContainsKey(aDriverID)) Then
                myDriverIDDictionary(aDriverID) = aDriverName
            Else
                myDriverIDDictionary.Add(aDriverID, aDriverName)
            End If
        End Sub

        ''' <summary>
        ''' Unknown driver numbers give an empty string, which HandleEntryItem treats as no current
        ''' driver.
        ''' </summary>
        Public Function GetDriverName(ByVal aDriverIndex As Int32) As String
            If (myDriverIDDictionary.ContainsKey(aDriverIndex)) Then
                Return myDriverIDDictionary(aDriverIndex)
            Else
                Return ""
            End If
        End Function

        Private Function GetNewCarNumber(ByVal carNumber As String, ByVal driverName As String) As String
            Dim shortDriverName As String = GetShortDriverName(driverName)
            Return carNumber & "_" & shortDriverName
        End Function

        Public Property LastGpsPointMessage() As CarGpsPointMessage
            Get
                Return _LastGpsPointMessage
            End Get
            Set(value As CarGpsPointMessage)
                _LastGpsPointMessage = value
            End Set
        End Property
        Private _LastGpsPointMessage As CarGpsPointMessage

        Friend Class Crossing

            ''' <summary>
            ''' Defaults mark an unset crossing: type Unknown, ID -1 and lap -1.
            ''' </summary>
            Public Type As eCrossingType = eCrossingType.Unknown
            Public ID As Int32 = -1
            Public LapNumber As Int32 = -1

        End Class

    End Class

    ''' <summary>
    ''' Contains the parsed messages and a time to order this list of messages.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class MessageWrapper

        ''' <summary>
        ''' Initialized to an empty list so callers can add messages without creating one first.
        ''' </summary>
        Public Property Message() As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

        Public Property SessionTime() As Double

    End Class

End Class
