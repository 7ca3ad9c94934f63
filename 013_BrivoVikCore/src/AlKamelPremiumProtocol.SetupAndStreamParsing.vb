' Configures the AlKamel parser from connection options, handles the socket lifecycle, and turns
' incoming text into timing messages. Both ProcessSocketStream and ProcessDatabaseStream split the
' incoming text into lines with myMessageReceiveBuffer.ReceiveData and pass each line to
' HandleRawMessage. HandleRawMessage dispatches on the text before the first colon to the login,
' data or error handlers. myIsDatabaseReplay is shared state: InitializeConnectionOptions clears
' it and HandleSocketConnectionEnded sets it, and while it is set LOGIN and ERROR replies are
' dropped. ResetVariables clears per-session state and rejoins the subscribed channels, and
' IsFullHistorySnapshot judges whether received history covers the known cars.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.CS
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages.Base
Imports BrivoVik.Core.Definitions.Communication.Messages.Factories
Imports BrivoVik.Core.Definitions.Communication.Messages.Static.Factories
Imports BrivoVik.Core.Definitions.Communication.Messages.Updates
Imports BrivoVik.Core.Definitions.Communication.Messaging
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataContainers.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class AlKamelPremiumProtocol
    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser
    Implements IConfigurableSSLMessageParser

#Region "Initialization"

    ''' <summary>
    ''' Reads the recognised keys of AdditionalConnectionInformation into fields, matching each key
    ''' case-insensitively through ToLower. Every recognised key is recorded whatever its value, and
    ''' the unrecognised keys are forwarded to myDoubleFeedManager. If the options are Nothing it
    ''' returns early and keeps the previous options, but the replay flag has still been cleared.
    ''' </summary>
    Private Sub InitializeConnectionOptions(ByVal aConnectionOptions As CommunicationInterfaceOptions)
        myIsDatabaseReplay = False
        If aConnectionOptions Is Nothing OrElse aConnectionOptions Is Nothing Then Return
        myConnectionOptions = aConnectionOptions
        ' The set ignores case, so the remainder filter below drops "UserName" just as it drops
        ' "username".
        Dim processedAdditionalKeys As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
        For Each kvp In myConnectionOptions.AdditionalConnectionInformation
            Select Case kvp.Key.ToLower
                Case "username"
                    myUsername = kvp.Value
                    processedAdditionalKeys.Add(kvp.Key)
                Case "password"
                    myPassword = kvp.Value
                    processedAdditionalKeys.Add(kvp.Key)
                ' "enhanced" gives Enhanced and "true" gives True, in any case. Any other text,
                ' including a typo, gives False, while a Nothing value leaves the previous mode in
                ' place.
                Case "read history"
                    If kvp.Value IsNot Nothing Then
                        If kvp.Value.ToLower = "enhanced" Then
                            myReadHistoryMode = eReadHistory.Enhanced
                        ElseIf kvp.Value.ToLower = "true" Then
                            myReadHistoryMode = eReadHistory.True
                        Else
                            myReadHistoryMode = eReadHistory.False
                        End If
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "force full timing"
                    If kvp.Value IsNot Nothing Then
                        ' As with the other boolean keys here, only "true" in any case sets the
                        ' flag. Any other text clears it, and Nothing leaves it unchanged.
                        myIsFullTimingRequired = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "save replay"
                    If kvp.Value IsNot Nothing Then
                        mySaveReplay = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "subscribe to x2 channel"
                    If kvp.Value IsNot Nothing Then
                        mySubscribeToX2 = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "subscribe to fiawec channel"
                    If kvp.Value IsNot Nothing Then
                        mySubscribeToFiaWEC = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "subscribe to tyres channel"
                    If kvp.Value IsNot Nothing Then
                        mySubscribeToTyres = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "reset session if required"
                    If kvp.Value IsNot Nothing Then
                        myResetSessionOnNullTiming = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                ' The value must match exactly apart from case. "gps" and "rgps" map to
                ' themselves, "gps,rgps" or "both" map to "both", and anything else, for example
                ' "gps, rgps" with a space, maps to "no".
                Case "gps"
                    If kvp.Value IsNot Nothing Then
                        If kvp.Value.Equals("gps", StringComparison.InvariantCultureIgnoreCase) Then
                            myGPSType = "gps"
                        ElseIf kvp.Value.Equals("rgps", StringComparison.InvariantCultureIgnoreCase) Then
                            myGPSType = "rgps"
                        ElseIf kvp.Value.Equals("gps,rgps", StringComparison.InvariantCultureIgnoreCase) OrElse kvp.Value.Equals("both", StringComparison.InvariantCultureIgnoreCase) Then
                            myGPSType = "both"
                        Else
                            myGPSType = "no"
                        End If
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "record gps"
                    If kvp.Value IsNot Nothing Then
                        myRecordGPS = kvp.Value.ToLower = "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "disable ssl"
                    If kvp.Value IsNot Nothing Then
                        ' The meaning is inverted: "true" disables SSL, so myUseSsl becomes False,
                        ' and any other non-null value turns SSL on.
                        myUseSsl = kvp.Value.ToLower <> "true"
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "timing.liveevents.loop to do not use"
                    If kvp.Value IsNot Nothing Then
                        ' The entries are split on commas but not trimmed, so "L1, L2" yields "L1"
                        ' and " L2".
                        myListOfLoopsToExclude = kvp.Value.Split(",").ToList
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "micro sectors"
                    ' The definitions are cleared before the value is checked, so an empty or
                    ' blank value removes any earlier micro sectors.
                    myListOfMicroSectorDefinitions.Clear()
                    If kvp.Value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(kvp.Value) Then
                        If kvp.Value.Trim.ToLower = "auto-generated" Then
                            myAutoGenerateMicroSectors = True
                        Else
                            ' Entries are separated by ';' and each has either three
                            ' comma-separated fields (name first) or two fields, which get the
                            ' name "MS" plus the entry's position. For "A,B;S2,B,C;X", the first
                            ' entry becomes MS1 with A and B, the second becomes S2 with B and C,
                            ' and "X" is skipped because it has one field.
                            Dim splittedString = kvp.Value.Split(";")
                            For i = 0 To splittedString.Count - 1
                                Dim microSectorNameWithLoops = splittedString(i).Split(",")
                                If microSectorNameWithLoops.Count = 3 Then
                                    myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition(microSectorNameWithLoops(0).Trim, microSectorNameWithLoops(1).Trim, microSectorNameWithLoops(2).Trim))
                                ElseIf microSectorNameWithLoops.Count = 2 Then
                                    ' The generated number counts every entry, so a two-field
                                    ' entry in third place is named MS3 even when the entries
                                    ' before it had explicit names.
                                    myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition("MS" & (i + 1).ToString, microSectorNameWithLoops(0).Trim, microSectorNameWithLoops(1).Trim))
                                End If
                            Next
                        End If
                    End If

                    processedAdditionalKeys.Add(kvp.Key)
                Case "use micro sectors as main sectors"
                    If kvp.Value IsNot Nothing Then
                        ' If parsing fails, Boolean.TryParse writes False into the field, so an
                        ' unparseable value switches micro sectors as main sectors off.
                        Boolean.TryParse(kvp.Value, myUseMicroSectorsAsMainSectors)
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "combine gtd"
                    ' This flag and the two pit-blocking flags below can only be switched on here.
                    ' A value other than "true" leaves them as they were.
                    If kvp.Value IsNot Nothing AndAlso kvp.Value.ToLower.Equals("true") Then
                        _combineGTD = True
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "block duplicate sf crossings in pits"
                    If kvp.Value IsNot Nothing AndAlso kvp.Value.ToLower.Equals("true") Then
                        _throttleSFCrossingsInPits = True
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "block loop crossings in pits"
                    If kvp.Value IsNot Nothing AndAlso kvp.Value.ToLower.Equals("true") Then
                        _blockLoopCrossingsInPits = True
                    End If
                    processedAdditionalKeys.Add(kvp.Key)
                Case "add group to category"
                    Dim result As Boolean
                    ' Unlike the micro-sector flag, this field is updated only when the value
                    ' parses, so a bad value keeps the earlier setting.
                    If kvp.Value IsNot Nothing AndAlso Boolean.TryParse(kvp.Value, result) Then
                        _addGroupToCategory = result
                    End If
                    processedAdditionalKeys.Add(kvp.Key)

            End Select
        Next

        ' Only keys not consumed above are passed on, and their original casing and values are
        ' kept.
        Dim additionalInfoRemainder As New Dictionary(Of String, String)
        For Each kvp In myConnectionOptions.AdditionalConnectionInformation
            If Not processedAdditionalKeys.Contains(kvp.Key) Then
                additionalInfoRemainder.Add(kvp.Key, kvp.Value)
            End If
        Next
        ' The speed-trap flag is passed to the double-feed manager as 1 or 0.
        Dim isSpeedTrapDefined = If(_isSpeedTrapDefined, 1, 0)

        myDoubleFeedManager.Initialize(New CommunicationInterfaceOptions(additionalInfoRemainder.AsReadOnly), isSpeedTrapDefined)
    End Sub

#End Region

#Region "ISocketTimingMessageParser"
#Region "Overrides"
    ''' <summary>
    ''' Handles the disconnection of the socket connection by the user
    ''' </summary>
    Public Overridable Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

        ' Once the user ends the connection, the parser behaves as a database replay, so
        ' HandleRawMessage ignores later LOGIN and ERROR lines.
        myStopTimer = True
        myIsDatabaseReplay = True
    End Sub

    ''' <summary>
    ''' Handles the successful connection of the socket connection by the user
    ''' </summary>
    Public Overridable Sub HandleSocketConnectionMade(ByVal args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
        ' The ping is sent before the login message.
        SendPingCommand()
        SendLoginMessage()
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty array, so callers receive no initialization messages
    ''' from this parser.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Builds a fallback track of three 1000-long sectors that chain their loops "3"→"1", "1"→"2"
    ''' and "2"→"3". The total of 3000 equals the sum of the sectors. There is one speed trap at 0,
    ''' and the average and SFT sector lists are empty.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim sectionS1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim sectionS2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim sectionS3 As New SectorInfo("S3", "2", "3", 1000, True, False)


        Dim listSectors As New List(Of SectorInfo)
        listSectors.Add(sectionS1)
        listSectors.Add(sectionS2)
        listSectors.Add(sectionS3)

        Dim listAvgSectors As New List(Of SectorInfo)
        Dim listSFTSectors As New List(Of SectorInfo)

        Dim speedTrap1 = New SpeedTrapInfo("Speed1", 0)
        Dim listSpeedTrap As New List(Of SpeedTrapInfo)
        listSpeedTrap.Add(speedTrap1)

        Dim msg = New AdvTrackInformationMessage(listSectors, listAvgSectors, listSFTSectors, listSpeedTrap, New List(Of SectorInfo), "Default LMS Track", 3000, 3, "3", False)

        Return msg
    End Function

#End Region
    ''' <summary>
    ''' Returns true if the timing object together with the laps holds a complete history snapshot
    ''' </summary>
    Private Function IsFullHistorySnapshot(timingObject As JObject, laps As Dictionary(Of String, AlKamelCarLapsAnalysisObject)) As Boolean
        ' Returns False when there is no timing object or no known cars, because both tests below
        ' compare against myCars.Count.
        If timingObject Is Nothing OrElse myCars Is Nothing OrElse myCars.Count = 0 Then Return False
        Dim analysisObject = TryCast(timingObject("analysis"), JObject)
        Dim stintsObject = If(analysisObject IsNot Nothing, TryCast(analysisObject("stints"), JObject), Nothing)
        Dim carsWithCompleteStintLaps = 0
        If laps IsNot Nothing AndAlso laps.Count > 0 Then
            'cars with complete stint laps - typical in x2 history
            carsWithCompleteStintLaps = laps.Values.AsEnumerable().Count(Function(car) car?.laps Is Nothing OrElse car.laps.Count = 0 OrElse (car.laps.Keys.Min = 1 AndAlso car.laps.Count = car.laps.Keys.Max))
            ' VB's "/" divides as floating point, so with 7 cars the threshold is Ceiling(3.5) = 4
            ' complete cars.
            If carsWithCompleteStintLaps >= Math.Ceiling(myCars.Count / 2) Then Return True
        End If
        Dim carsWithAllZeroAccumTimeLastStint = 0
        If stintsObject IsNot Nothing Then
            ' The second test counts cars whose every stint object has a driverAccumTime that is
            ' missing or parses as 0. A car with no stint objects also counts, because All on an
            ' empty set is True.
            carsWithAllZeroAccumTimeLastStint = stintsObject.Properties.
            Where(Function(carProp) TypeOf carProp.Value Is JObject).Count(Function(carProp) CType(carProp.Value, JObject).Properties().Where(Function(stintProp) TypeOf stintProp.Value Is JObject).All(Function(stintProp)
                                                                                                                                                                                                    Dim driverAccumTime = CType(stintProp.Value, JObject)("driverAccumTime")
                                                                                                                                                                                                    Dim driverAccumTimeValue As Double
                                                                                                                                                                                                    Return driverAccumTime Is Nothing OrElse (Double.TryParse(driverAccumTime.ToString(), driverAccumTimeValue) AndAlso driverAccumTimeValue = 0)
                                                                                                                                                                                                End Function))
        End If
        ' The two counts are added together, and a car may be counted by both tests. For example,
        ' with 10 cars, 3 complete-lap cars (below the threshold of 5) plus 7 all-zero cars reach
        ' 10, so the result is True.
        Return carsWithCompleteStintLaps + carsWithAllZeroAccumTimeLastStint >= myCars.Count
    End Function

    ''' <summary>
    ''' Clears per-session caches and counters for a new session, then rejoins the FiaWEC and x2
    ''' channels according to the subscription flags read in InitializeConnectionOptions.
    ''' </summary>
    Protected Sub ResetVariables()
        myCars.Clear()
        myLapsHashSet.Clear()
        myLoopIndexNameDictionary.Clear()
        ' The session start and the history maximum are set to opposite extremes, so any real time
        ' compares below or above them.
        mySessionStartTime = Double.MaxValue
        myLastRaceControlMessageTime = -1
        myLastFlagMessageTime = -1
        myHasReceivedFinishFlag = False
        myReadHistoryMaxSessionTime = Double.MinValue
        myHasReceivedTimingMessage = False
        myHasReceivedWeatherMessage = False
        myLastRaceContolMessage = ""
        myLastWeatherMessageTime = -1
        myWaitingLiveObjects.Clear()
        myDictOfInvalidedLaps.Clear()
        myTrackLimitsByIndex.Clear()
        myNextTrackLimitWarningIndex = 0
        myTrackLoops.Clear()

        If mySubscribeToFiaWEC Then
            SendChannelMessage("JOIN", "FiaWEC")
        End If
        If mySubscribeToX2 Then
            SendChannelMessage("JOIN", "x2")
        End If

        myUTCOffset = 0
        ' The sector count returns to 3, matching CreateDefault3SectorTrack.
        myNumberOfSectors = 3
        myStoppedSeconds = 0

        ' The double-feed manager is reset last, after the channel JOIN messages have been sent.
        myDoubleFeedManager.Reset()
    End Sub

    ''' <summary>
    ''' Reads a message from the IDOD System
    ''' </summary>
    Public Overridable Function ProcessDatabaseStream(ByVal streamData As String, ByVal socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        ' Database stream data arrives gzipped and is decompressed first. Every message from this
        ' chunk shares the single arrival time taken below.
        myIsFileReplay = True
        streamData = Utilities.Compression.GetUnGzippedString(streamData)

        Dim arrivalTime As DateTime = Date.Now

        Dim listOfMessages As New List(Of BaseTimingMessage)
        Dim messageForFiles As String = String.Empty
        ' When replays are saved, blank-line-separated lines that mention the configured GPS type
        ' are dropped unless they also contain "timing". Without GPS content, the whole stream is
        ' kept.
        If mySaveReplay Then
            If (myGPSType.ToLower <> "no" AndAlso streamData.Contains(If(myGPSType, ""))) OrElse (myGPSType.ToLower = "both" AndAlso (streamData.Contains("gps") OrElse streamData.Contains("rgps"))) Then
                ' Double CRLF is treated as the message separator, so it is swapped for '|' before
                ' splitting.
                Dim lines = streamData.Replace(vbCrLf & vbCrLf, "|").Split("|"c)
                For Each line In lines
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    If (line.Contains(If(myGPSType, "")) OrElse (myGPSType.ToLower = "both" AndAlso (line.Contains("gps") OrElse line.Contains("rgps")))) AndAlso Not line.Contains("timing") Then Continue For
                    messageForFiles &= line & vbCrLf & vbCrLf
                Next
            Else
                messageForFiles = streamData
            End If
        End If

        ' messageForFiles only decides whether any raw copies are kept. When it is non-empty, each
        ' parsed line, GPS lines included, gets its own gzipped RawTextMessage after its parsed
        ' messages. Exceptions from HandleRawMessage are not caught on this path.
        For Each line In myMessageReceiveBuffer.ReceiveData(streamData)
            listOfMessages.AddRange(HandleRawMessage(line, arrivalTime, socketID))

            If mySaveReplay AndAlso Not String.IsNullOrEmpty(messageForFiles) Then
                Dim rawMsg As New RawTextMessage(arrivalTime, Utilities.Compression.GetGzippedString(line & vbCrLf))
                listOfMessages.Add(rawMsg)
            End If
        Next

        Return listOfMessages.ToArray()
    End Function
    ''' <summary>
    ''' Parses live socket text line by line and keeps a gzipped raw copy of most lines for replay.
    ''' </summary>
    Public Function ProcessSocketStream(ByVal streamData As String, ByVal socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Dim arrivalTime As DateTime = Date.Now
        Dim listOfMessages As New List(Of BaseTimingMessage)

        'warning: StringReceiveBuffer.ReceiveData can return multiple messages, so newline handling is different compared to other connections
        For Each line In myMessageReceiveBuffer.ReceiveData(streamData)
            Dim messages As BaseTimingMessage() = Nothing
            Try
                ' A failure on one line is logged and treated as producing no messages, so the
                ' remaining lines in the chunk are still processed.
                messages = HandleRawMessage(line, arrivalTime, socketID)
            Catch ex As Exception
                messages = {}
                logger.Error(ex, "{F34B712D-DA32-4754-A10A-D988986C15CB}", "Error processing message")
            End Try
            ' With GPS recording on, every raw line is kept. Otherwise a line is kept unless it
            ' produced only GPS point messages. A line that produced nothing is still kept,
            ' because All over an empty array would otherwise drop it.
            If myRecordGPS Then
                Dim rawMsg As New RawTextMessage(arrivalTime, Utilities.Compression.GetGzippedString(line & vbCrLf))
                listOfMessages.Add(rawMsg)
            Else
                If messages.Length = 0 OrElse Not messages.All(Function(x) TypeOf x Is CarGpsPointMessage OrElse TypeOf x Is BulkCarGpsPointMessage) Then
                    'do not save GPS messages processed from x2
                    Dim rawMsg As New RawTextMessage(arrivalTime, Utilities.Compression.GetGzippedString(line & vbCrLf))
                    listOfMessages.Add(rawMsg)
                End If
            End If

            ' The raw copy is added before the parsed messages of the same line.
            listOfMessages.AddRange(messages)
        Next
        Return listOfMessages.ToArray()
    End Function

    ''' <summary>
    ''' Handles a raw message which is clearly separated by : while the first section defines the Message text
    '''   while the remainder are additional paramters
    ''' </summary>
    Protected Function HandleRawMessage(ByVal messageStringToParse As String, ByVal aMessageReceiveTime As DateTime, socketID As String) As BaseTimingMessage()
        ' Expects "NAME:rest". A line with no colon yields an empty array, and a name other than
        ' LOGIN, JSON or ERROR also yields nothing.
        Dim listOfMessages As New List(Of BaseTimingMessage)

        Dim indexOfMessageName As Integer = messageStringToParse.IndexOf(":")
        Dim messageName As String = ""

        If (indexOfMessageName < 0) Then
            'haven't parsed the message name yet.
        Else

            messageName = messageStringToParse.Substring(0, indexOfMessageName)
            messageStringToParse = messageStringToParse.Remove(0, (indexOfMessageName + 1))
            'Ignore the first delimiter.
            messageStringToParse = RemoveFirstNOccurences(messageStringToParse, ":", 2)
            Select Case messageName
                Case "LOGIN"
                    'We're receiving a reply from the login command
                    If myIsDatabaseReplay Then Return listOfMessages.ToArray()
                    HandleLoginReply(messageStringToParse)
                Case "JSON"
                    'Status Or Timing JSON Object
                    Dim messages = HandleDataMessage(messageStringToParse, aMessageReceiveTime)
                    ' HandleDataMessage can return Nothing, which is treated as no messages.
                    If messages IsNot Nothing Then listOfMessages.AddRange(messages)
                Case "ERROR"
                    If myIsDatabaseReplay Then Return listOfMessages.ToArray()
                    HandleErrorReply(messageStringToParse, socketID)
            End Select
        End If

        Return listOfMessages.ToArray()
    End Function
End Class
