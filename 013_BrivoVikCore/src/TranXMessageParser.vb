' Turns the binary record stream from a timing server into timing messages, and can replay that
' stream from stored text. Bytes from each socket are gathered per socket ID, split into records
' and unescaped. Their fields are then decoded using a table that maps record type and field ID to
' a read mode. Passing records become heartbeat, competitor, driver, sector, pit and start/finish
' crossing messages, matched against line names and car definitions from a JSON config loaded in
' the constructor; time-of-day records become heartbeats. Every raw chunk is also echoed as a hex
' text message, which ProcessDatabaseStream parses back into bytes for replay.
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core.Definitions.Enums
<TSMessageParser("{657942E7-BA79-4D94-8DF1-EF467BF52E9C}", "TranX Server", "1.0.0", NumberOfEndPoints:=5)>
Public Class TranXMessageParser
    Implements IByteArraySocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)
    ''' <summary>
    ''' Read modes for a field's value; ReadFields advances by 1 byte for boolean and byte, 2 for
    ''' word and smallint, 4 for dword and integer, 8 for qword, and by the field's declared length
    ''' for string.
    ''' </summary>
    Private Enum eDataReadMode
        [boolean] = 0
        ''' <summary>
        ''' unsigned 8 bit
        ''' </summary>
        [byte] = 1
        word = 2
        dword = 3
        qword = 4
        smallint = 5
        [integer] = 6
        [string] = 7
    End Enum
    ''' <summary>
    ''' Per-socket receive buffers, keyed by socket ID and created on first data, so a partial
    ''' record from one socket is kept apart from another's.
    ''' </summary>
    Private myBuffers As New Dictionary(Of String, ByteArrayReceiverBuffer)
    ''' <summary>
    ''' Track layout from the JSON config (line names, sectors, pit lines and car definitions);
    ''' stays the empty default when no path is given or loading throws.
    ''' </summary>
    Private myX2Config As New X2ConfigDefinition2
    ''' <summary>
    ''' Stays DateTime's default when the option is missing or does not parse, so session times are
    ''' then measured from that default.
    ''' </summary>
    Private mySessionStartTime As DateTime
    Private myConfigFilePath As String
    Private mySessionName As String = ""
    ''' <summary>
    ''' Competitors seen at a pit-in line and not yet at a pit-out line; a pit-out message is only
    ''' produced for a competitor in this set.
    ''' </summary>
    Private myListOfCarsInPits As New HashSet(Of String)
    Private myIsConnected As Boolean = False
    ''' <summary>
    ''' Record type to (field ID to read mode); ReadFields decodes only the fields listed here and
    ''' skips the rest by their declared length.
    ''' </summary>
    Private myDictionaryOfMessageDataTypes As New Dictionary(Of UShort, Dictionary(Of Byte, eDataReadMode))
    Private timer As Threading.Timer


    ''' <summary>
    ''' InitCRC16 runs first so CalcCRC16 works on this instance. Option errors are logged and
    ''' swallowed so the field table below is still built.
    ''' </summary>
    Public Sub New(anOptions As CommunicationInterfaceOptions)
        InitCRC16()
        Try
            If Not anOptions Is Nothing Then
                If anOptions.AdditionalConnectionInformation.ContainsKey("TranX Config File Path") Then
                    myConfigFilePath = anOptions.AdditionalConnectionInformation("TranX Config File Path")
                    Dim json_string = System.IO.File.ReadAllText(myConfigFilePath)
                    myX2Config = Newtonsoft.Json.JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(json_string)
                End If
                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Start Time") Then
                    ' Expects text in the form yyyy-MM-dd HH:mm:ss, invariant culture, read as
                    ' local time; the result of TryParseExact is ignored, so a value in another
                    ' format leaves the default.
                    DateTime.TryParseExact(anOptions.AdditionalConnectionInformation("Session Start Time"), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, mySessionStartTime)
                End If
                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Name") Then
                    mySessionName = anOptions.AdditionalConnectionInformation("Session Name")
                End If
            End If
        Catch ex As Exception
            logger.[Error](ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}", "Error processing the CommunicationInterfaceOptions")
        End Try

        'now set up data
        myDictionaryOfMessageDataTypes.Add(1, New Dictionary(Of Byte, eDataReadMode))
        ' Record type 1 is a passing: field 3 is the transponder number and field 4 the stamp read
        ' by ProcessPassingMessage, while field 2 gives the line suffix.
        myDictionaryOfMessageDataTypes.Item(1).Add(1, eDataReadMode.dword)
        myDictionaryOfMessageDataTypes.Item(1).Add(2, eDataReadMode.byte)
        myDictionaryOfMessageDataTypes.Item(1).Add(3, eDataReadMode.dword)
        myDictionaryOfMessageDataTypes.Item(1).Add(19, eDataReadMode.dword)
        myDictionaryOfMessageDataTypes.Item(1).Add(4, eDataReadMode.qword)
        myDictionaryOfMessageDataTypes.Item(1).Add(16, eDataReadMode.qword)
        myDictionaryOfMessageDataTypes.Item(1).Add(5, eDataReadMode.word)
        myDictionaryOfMessageDataTypes.Item(1).Add(6, eDataReadMode.word)
        myDictionaryOfMessageDataTypes.Item(1).Add(8, eDataReadMode.word)
        myDictionaryOfMessageDataTypes.Item(1).Add(10, eDataReadMode.string)
        myDictionaryOfMessageDataTypes.Item(1).Add(14, eDataReadMode.dword)
        myDictionaryOfMessageDataTypes.Item(1).Add(15, eDataReadMode.byte)
        myDictionaryOfMessageDataTypes.Item(1).Add(20, eDataReadMode.byte)



        ' Record type 2 is decoded, but ProcessStatusMessage makes no messages from it.
        myDictionaryOfMessageDataTypes.Add(2, New Dictionary(Of Byte, eDataReadMode))
        myDictionaryOfMessageDataTypes.Item(2).Add(&H1, eDataReadMode.word)
        myDictionaryOfMessageDataTypes.Item(2).Add(6, eDataReadMode.byte)
        myDictionaryOfMessageDataTypes.Item(2).Add(7, eDataReadMode.byte)
        myDictionaryOfMessageDataTypes.Item(2).Add(10, eDataReadMode.byte)
        myDictionaryOfMessageDataTypes.Item(2).Add(11, eDataReadMode.byte)
        myDictionaryOfMessageDataTypes.Item(2).Add(12, eDataReadMode.byte)


        ' Record type 36: field 1 is the 8-byte stamp that ProcessTimeMessage turns into a
        ' heartbeat.
        myDictionaryOfMessageDataTypes.Add(36, New Dictionary(Of Byte, eDataReadMode))
        myDictionaryOfMessageDataTypes.Item(36).Add(&H1, eDataReadMode.qword)
        myDictionaryOfMessageDataTypes.Item(36).Add(4, eDataReadMode.word)
        myDictionaryOfMessageDataTypes.Item(36).Add(5, eDataReadMode.qword)

        ' Fields 0x81, 0x83 and 0x85 go into every type added above. The loop must stay after all
        ' types are added: a type added later would lack these fields, and adding these keys twice
        ' would throw.
        For Each aDict In myDictionaryOfMessageDataTypes.Values
            aDict.Add(&H81, eDataReadMode.dword)
            aDict.Add(&H83, eDataReadMode.dword)
            aDict.Add(&H85, eDataReadMode.qword)

        Next
    End Sub

    ''' <summary>
    ''' Timer callback: while connected, it re-arms the one-shot timer for another 5000 ms, so the
    ''' chain stops once HandleSocketConnectionEnded clears the flag.
    ''' </summary>
    Private Sub SendHeartbeat(state As Object)
        If myIsConnected Then
            timer.Change(5000, System.Threading.Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Builds a request record: SOR 0x8E, flags, two length bytes, two CRC bytes, two sequence
    ''' bytes, and the record type as two bytes. Each requested field ID follows with a zero length,
    ''' then EOR 0x8F. Length and CRC are patched in afterwards, and the CRC covers the whole record
    ''' while its own bytes are still zero. Example: type 1 asking for fields 3 and 4 gives 10 + 4 +
    ''' 1 = 15 bytes, so the length bytes are 0x0F, 0x00 on a little-endian machine.
    ''' </summary>
    Private Function GetRequestBytes(tor As Byte, fieldsToAskFor() As Byte) As Byte()
        Dim result = New List(Of Byte)
        result.Add(&H8E) 'SOR
        result.Add(1) 'Flags - bit0 = 0 = 1 byte length, =1 = 4 byte length (not used except maybe for long messages)
        result.Add(0) 'length (80001 only)
        result.Add(0) 'length (80001 only)
        result.Add(0) 'CRC (800001 only)
        result.Add(0) 'CRC (800001 only)
        result.Add(0) 'SEQ (800001 only)
        result.Add(0) 'SEQ (800001 only)
        result.Add(tor) 'TOR
        result.Add(0) 'TOR
        For Each aField In fieldsToAskFor
            result.Add(aField)
            result.Add(0)
        Next
        result.Add(&H8F) 'EOR
        Dim bytes = BitConverter.GetBytes(CUShort(result.Count))
        result(2) = bytes(0)
        result(3) = bytes(1)

        Dim crcbytes = BitConverter.GetBytes(CalcCRC16(result.ToArray))
        result(4) = crcbytes(0)
        result(5) = crcbytes(1)

        Return result.ToArray
    End Function


    Public ReadOnly Property Timeout As Integer Implements IByteArraySocketTSMessageParser.Timeout
        Get
            Return 60000
        End Get
    End Property
    Public Event SendDataToServer As EventHandler(Of SendByteArrayDataToServerEventArgs) Implements IByteArraySocketTSMessageParser.SendDataToServer
    ''' <summary>
    ''' Byte offsets within an unescaped received record, used by ProcessByteArray and ReadFields.
    ''' </summary>
    Private Const SOR_ADDRESS As Integer = 0
    Private Const FLAGS_ADDRESS As Integer = 6
    Private Const TOR_ADDRESS As Integer = 8
    Private Const START_ADDRESS_FIELDS As Integer = 10

    ''' <summary>
    ''' Marks the connection live and starts a one-shot 5000 ms timer whose callback keeps re-arming
    ''' itself while connected.
    ''' </summary>
    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements IByteArraySocketTSMessageParser.HandleSocketConnectionMade
        myIsConnected = True
        Me.timer = New Threading.Timer(AddressOf SendHeartbeat, Nothing, 5000, System.Threading.Timeout.Infinite)

    End Sub

    Public Sub HandleSocketConnectionEnded() Implements IByteArraySocketTSMessageParser.HandleSocketConnectionEnded
        myIsConnected = False
    End Sub


    ''' <summary>
    ''' Each raw chunk first becomes a RawTextMessage holding the bytes as dash-separated hex, then
    ''' a semicolon and the socket ID; ProcessDatabaseStream parses this format back. The socket's
    ''' buffer is made with 0x8F as its byte argument, and each array it returns is handled as one
    ''' record. Records that yield Nothing add nothing. All messages from one chunk share one
    ''' arrival time.
    ''' </summary>
    Public Function ProcessSocketStream(streamData() As Byte, socketID As String) As BaseTimingMessage() Implements IByteArraySocketTSMessageParser.ProcessSocketStream
        Dim messageTime = DateTime.Now
        Dim bytes = streamData
        If Not myBuffers.ContainsKey(socketID) Then
            myBuffers.Add(socketID, New ByteArrayReceiverBuffer(&H8F))
        End If
        Dim byteArray = myBuffers(socketID).ReceiveData(bytes)
        Dim rval As New List(Of BaseTimingMessage)
        rval.Add(New RawTextMessage(BitConverter.ToString(streamData) & ";" & socketID))
        For Each aByteArray In byteArray
            Dim x = ProcessByteArray(aByteArray, socketID, messageTime)
            If x IsNot Nothing Then
                rval.AddRange(x)
            End If
        Next
        Return rval.ToArray
    End Function

    ''' <summary>
    ''' Walks the record backwards so that, on meeting the escape byte 0x8D, the byte that followed
    ''' it is already at the front of the list and has 0x20 subtracted; the 0x8D itself is dropped.
    ''' Example: 8D AF becomes AF - 20 = 8F. A trailing 0x8D has nothing after it and is simply
    ''' dropped.
    ''' </summary>
    Private Function UnescapeByteArray(aByteArray() As Byte) As Byte()
        'we get a single message with escape characters, lets unescape them
        Dim l = New List(Of Byte)
        For i = aByteArray.Count - 1 To 0 Step -1
            If aByteArray(i) = &H8D Then
                If l.Count > 0 Then l(0) -= &H20
            Else
                l.Insert(0, aByteArray(i))
            End If

        Next

        Return l.ToArray
    End Function

    ''' <summary>
    ''' The record type is the 16-bit value at offset 8, and bit 0 of the 16-bit value at offset 6
    ''' selects 4-byte field lengths. Types 1 and 36 yield message lists. Type 2 yields Nothing, and
    ''' any other type falls out of the Select and also returns Nothing, which ProcessSocketStream
    ''' skips. An unescaped record shorter than 10 bytes makes BitConverter throw.
    ''' </summary>
    Private Function ProcessByteArray(bytes() As Byte, aSocketId As String, now As DateTime) As List(Of BaseTimingMessage)
        Dim unesc = UnescapeByteArray(bytes)
        Dim trec = BitConverter.ToUInt16(unesc, TOR_ADDRESS)
        Dim flags = BitConverter.ToUInt16(unesc, FLAGS_ADDRESS)
        Dim isFourByteLength = (flags And &H1) = 1
        Dim fields = ReadFields(unesc, isFourByteLength, trec)
        Select Case trec
            Case 1 'passing
                Return ProcessPassingMessage(fields, aSocketId, now)
            Case 2 'Combined Status message
                Return ProcessStatusMessage(fields)
            Case 36 'time of day and count by
                Return ProcessTimeMessage(fields)
        End Select
    End Function

    ''' <summary>
    ''' Needs field 3 (transponder number) and field 4 (stamp), and returns an empty list without
    ''' either. The line name is the socket ID, a dash and field 2, or -1 when field 2 is missing.
    ''' So socket A with field 2 = 3 gives line A-3, which must match names in the config.
    ''' </summary>
    Private Function ProcessPassingMessage(fields As Dictionary(Of Byte, Object), aSocketId As String, now As Date) As List(Of BaseTimingMessage)
        Dim rval = New List(Of BaseTimingMessage)
        If Not fields.ContainsKey(3) OrElse Not fields.ContainsKey(4) Then
            Return rval
        End If
        Dim aCombSocketId = ""
        If Not fields.ContainsKey(2) Then
            aCombSocketId = aSocketId & "-1"
        Else
            aCombSocketId = aSocketId & "-" & fields(2).ToString
        End If

        Dim aPass = fields(3)
        Dim aRfid = CType(aPass, UInteger)
        Dim transponderid = aRfid.ToString
        Dim timeOfDayAndSessTime = GetTimeOfDayAndSessionTimeFromStamp(CType(fields(4), ULong))
        Dim sessTime = timeOfDayAndSessTime.Item2
        Dim timeOfDay = timeOfDayAndSessTime.Item1
        ' The reported times come from the arrival time (seconds since the session start and since
        ' midnight), replacing the values derived from the stamp just above.
        sessTime = (now - mySessionStartTime).TotalSeconds
        timeOfDay = now.TimeOfDay.TotalSeconds
        Dim aHeartbeat As New HeartbeatMessage(eTrackStatus.GreenFlag, -1, -1, sessTime, timeOfDay)
        rval.Add(aHeartbeat)
        ' A config car whose transponder list holds this number supplies the competitor ID;
        ' otherwise the transponder number itself is used.
        Dim aCarnum As CarDefinition = myX2Config.ManualCarDefinitions.FirstOrDefault(Function(x) x.TransponderIDs.Contains(transponderid))

        Dim competitorId As String = ""
        If aCarnum IsNot Nothing Then
            competitorId = aCarnum.HHCarID
        Else
            competitorId = transponderid
        End If
        ' Competitor and driver messages are sent on every passing, with placeholder names.
        rval.Add(New CompetitorMessage(competitorId, competitorId, 1, 0, "Unknown", "???", "???"))
        rval.Add(New DriverMessage("", "???", competitorId, True))

        If Not String.IsNullOrEmpty(competitorId) Then
            Dim lineName = aCombSocketId
            ' The in-pit start/finish line counts as the main start/finish line for sectors. The main
            ' start/finish list needs at least one entry, or Item(0) throws.
            If myX2Config.InPitStartFinishLines.Any AndAlso lineName = myX2Config.InPitStartFinishLines.Item(0) Then lineName = myX2Config.StartFinishLines.Item(0)
            ' A sector crossing is only made when some sector ends at this line; it is flagged as
            ' start/finish when the line is in the start/finish list.
            If myX2Config.Sectors.FirstOrDefault(Function(x) x.EndTimeLine = lineName) IsNot Nothing Then
                Dim as1 As New AdvSectorTimeLineCrossing(competitorId, lineName, timeOfDay, -1, myX2Config.StartFinishLines.Contains(lineName), sessTime, False)
                rval.Add(as1)
            Else
                logger.InfoExt("{5603B3BA-7511-4A20-8EB1-8BF5286D5A5B}", $"Sector is nothing: {lineName}")
            End If
            ' Pit handling uses the unmapped line name, so the in-pit start/finish line is not
            ' replaced by the main line here.
            Dim linename2 = aCombSocketId
            'now the pit IN
            If myX2Config.PitInTimeLines.Contains(linename2) Then
                myListOfCarsInPits.Add(competitorId)
                Dim pi As New PitInMessage(competitorId, sessTime, timeOfDay)
                rval.Add(pi)
            ElseIf myX2Config.PitOutTimeLines.Contains(linename2) Then
                ' A pit-out without a prior pit-in is ignored; a repeated pit-in emits a message
                ' each time while the set keeps one entry.
                If myListOfCarsInPits.Contains(competitorId) Then
                    myListOfCarsInPits.Remove(competitorId)
                    Dim po As New PitOutMessage(competitorId, sessTime, -1, timeOfDay)
                    rval.Add(po)
                End If
            End If
            ' The lap crossing uses the mapped name, so the in-pit start/finish line counts too,
            ' and its in-pit flag is true when the original line is that in-pit line. This also
            ' needs StartFinishLines to have an entry.
            If lineName = myX2Config.StartFinishLines(0) Then
                Dim aCrossing As New BasicTimeCrossingMessage(competitorId, Double.MaxValue, sessTime, myX2Config.InPitStartFinishLines.Any AndAlso linename2 = myX2Config.InPitStartFinishLines(0), False)
                rval.Add(aCrossing)
            End If
        End If

        Return rval
    End Function

    ''' <summary>
    ''' Divides the stamp by 1,000,000 and lets the DateTime extension turn the result into a date.
    ''' Returns seconds since midnight as Item1 and seconds since the session start as Item2.
    ''' </summary>
    Private Function GetTimeOfDayAndSessionTimeFromStamp(aStamp As ULong) As Tuple(Of Double, Double)
        Dim dbltime = Convert.ToDouble(aStamp) / 1000000
        Dim theTime = DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, dbltime)
        Dim sessionTime = (theTime - mySessionStartTime).TotalSeconds 'time since last session change
        Dim TimeOfDay = theTime.TimeOfDay.TotalSeconds
        Return New Tuple(Of Double, Double)(TimeOfDay, sessionTime)
    End Function

    ''' <summary>
    ''' Type 36 needs field 1. The heartbeat carries an unknown track status and times derived from
    ''' that stamp, not from arrival time.
    ''' </summary>
    Private Function ProcessTimeMessage(aFields As Dictionary(Of Byte, Object)) As List(Of BaseTimingMessage)
        Dim rval = New List(Of BaseTimingMessage)
        If Not aFields.ContainsKey(1) Then
            Return rval
        End If
        Dim aStamp As ULong = aFields(1)
        Dim timeOfDayAndSessTime = GetTimeOfDayAndSessionTimeFromStamp(aStamp)
        rval.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, timeOfDayAndSessTime.Item2, timeOfDayAndSessTime.Item1))
        Return rval
    End Function

    Private Function ProcessStatusMessage(aFields As Dictionary(Of Byte, Object)) As List(Of BaseTimingMessage)
        Return Nothing
    End Function

    ''' <summary>
    ''' Fields start at offset 10, each as one ID byte, a length of 1 or 4 bytes, then the value. A
    ''' field whose bytes run past the end stops reading and returns what was gathered. Known fields
    ''' advance by their read mode's size, unknown fields skip by the length, and a record type
    ''' missing from the table adds nothing. Example for type 1: 03 04 plus four bytes gives field 3
    ''' as a UInt32, and idx moves from 10 to 16. A field ID seen twice makes Add throw.
    ''' </summary>
    Private Function ReadFields(bytes() As Byte, anIsFourByteLength As Boolean, aTypeOfRecord As UShort) As Dictionary(Of Byte, Object)
        Dim rval = New Dictionary(Of Byte, Object)
        Dim idx = START_ADDRESS_FIELDS 'we start at 10
        While True
            If idx >= bytes.Count Then
                Return rval
            End If
            Dim fieldId = bytes(idx)
            idx += 1
            Dim length As UInt32

            If anIsFourByteLength Then
                ' All four length bytes must be present before BitConverter reads them.
                If idx + 3 >= bytes.Count Then Return rval
                length = BitConverter.ToUInt32(bytes, idx)
                idx += 4
            Else
                If idx >= bytes.Count Then Return rval
                length = bytes(idx)
                idx += 1
            End If
            ' The declared value must fit in the record; for example, idx 12 with length 4 needs
            ' at least 16 bytes.
            If idx + length - 1 >= bytes.Count Then 'not enough bytes found
                Return rval
            End If
            If myDictionaryOfMessageDataTypes.ContainsKey(aTypeOfRecord) Then
                Dim dataTypes = myDictionaryOfMessageDataTypes(aTypeOfRecord)
                If dataTypes.ContainsKey(fieldId) Then
                    Select Case dataTypes(fieldId)
                        Case eDataReadMode.byte
                            rval.Add(fieldId, bytes(idx))
                            idx += 1
                        Case eDataReadMode.smallint
                            rval.Add(fieldId, BitConverter.ToInt16(bytes, idx))
                            idx += 2
                        Case eDataReadMode.word
                            rval.Add(fieldId, BitConverter.ToUInt16(bytes, idx))
                            idx += 2
                        Case eDataReadMode.boolean
                            If bytes(idx) > 0 Then
                                rval.Add(fieldId, True)
                            Else
                                rval.Add(fieldId, False)
                            End If
                            idx += 1
                        Case eDataReadMode.dword
                            rval.Add(fieldId, BitConverter.ToUInt32(bytes, idx))
                            idx += 4
                        Case eDataReadMode.qword
                            rval.Add(fieldId, BitConverter.ToUInt64(bytes, idx))
                            idx += 8
                        Case eDataReadMode.integer
                            rval.Add(fieldId, BitConverter.ToInt32(bytes, idx))
                            idx += 4
                        Case eDataReadMode.string
                            ' Strings are decoded as UTF-8 over exactly the declared length.
                            rval.Add(fieldId, System.Text.Encoding.UTF8.GetString(bytes, idx, length))
                            idx += length
                        Case Else
                    End Select

                Else
                    ' not implemented - skip
                    idx += length
                End If
            End If
        End While
        Return rval

    End Function

    ''' <summary>
    ''' Sent before any data: a green-flag heartbeat with -1 times, a track message built from the
    ''' config, and a practice session info message when a session name was given.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IByteArraySocketTSMessageParser.GetInitializationMessages
        Dim rval As New List(Of BaseTimingMessage) From {New HeartbeatMessage(eTrackStatus.GreenFlag, -1, -1, -1, -1), X2Helpers.GetTrackMessage(myX2Config)}
        If Not String.IsNullOrEmpty(mySessionName) Then
            rval.Add(New SessionInfoMessage(mySessionName, mySessionName, eSessionType.Practice, Me, Date.Now))
        End If
        Return rval.ToArray
    End Function

    ''' <summary>
    ''' CRC16Table - stores the pre-calculated values of the CRC for each
    ''' 256 single-byte long binary sequence.
    ''' </summary>
    Private CRC16Table(255) As UShort

    '/// <summary>
    '/// InitCRC16
    '/// 
    '/// What it does is to calculate 256 CRC values using the CCITT polynomial
    '/// and stores them in the CRC16Table field.
    '/// 
    '/// To calculate the CRC for a particular file, either call Calculate16Value
    '/// with the sequence that you want to generate the CRC for OR call Calc16Init
    '/// without argument to initialize the CRC16 value, then call Calc16 repeatedly
    '/// for as many bytes as you need to calculate the CRC16 in the sequence that
    '/// you need the CRC16 value in, then call Calc16End and save its value.
    '/// 
    '/// </summary>
    Private Sub InitCRC16()
        Dim t As UShort
        Dim i, j As UShort
        ' Each entry starts as the byte shifted into the top of 16 bits. Eight shift steps follow,
        ' each XORing in the polynomial 0x1021 whenever the top bit was set before the shift.
        For i = 0 To 255
            'Initialize value to be [iterated].
            t = CType(i << 8, UShort)
            For j = 0 To 7
                t = CType(t << 1, UShort) Xor (If((t And &H8000) <> 0, &H1021, 0))
            Next j

            'Store value in CRC Table.
            CRC16Table(i) = t

        Next i
    End Sub

    '/// <summary>
    '/// Calculate16Value
    '/// 
    '/// Calculates the CRC-16 value of an ASCII string given the run-time
    '/// CRC16_Table().  Note!  CRC16_Table must be calculated and stored by
    '/// the function InitCRC16 before any calls to this function can
    '/// succeed.
    '/// </summary>
    '/// <param name="Bytes">
    '/// Array of Bytes to calculate the CRC Value
    '/// </param>
    Public Function CalcCRC16(ByVal anArray() As Byte) As UInt16
        ' Starts from 0xFFFF. For each byte, the table entry for the CRC's high byte is XORed with
        ' the CRC shifted left by 8 and with the data byte. The table must already be filled,
        ' which the constructor does first. An empty array makes CUShort(-1) throw an
        ' OverflowException.
        Dim CRC As UShort = &HFFFF
        Dim i As UShort

        For i = 0 To CUShort(anArray.Count - 1)
            CRC = CRC16Table(CRC >> 8 And 255) Xor CType(CRC << 8, UShort) Xor anArray(i)
        Next i

        Return CRC
    End Function


    ''' <summary>
    ''' Reverses the RawTextMessage format from ProcessSocketStream: 8E-01-0F;A splits into the
    ''' bytes 8E, 01, 0F and the socket ID A. Anything other than exactly one semicolon returns
    ''' Nothing. The bytes go through the same per-socket buffers as live data.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim data = streamData.Split(";")
        If data.Count <> 2 Then Return Nothing
        Dim data2 = data(0).Split("-")
        Dim result(data2.Length - 1) As Byte
        For i = 0 To data2.Length - 1
            result(i) = Convert.ToByte(data2(i), 16)
        Next
        Return ProcessSocketStream(result, data(1))
    End Function

    ''' <summary>
    ''' Returns the index of the first sector, start/finish or speed-trap crossing message, or the
    ''' list's count when there is none. Exceptions are swallowed, and the index reached so far is
    ''' returned.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim rval As Integer = 0
        Try
            While rval < aRawMessageList.Count AndAlso Not (TypeOf aRawMessageList.Item(rval) Is BasicTimeCrossingMessage Or TypeOf aRawMessageList.Item(rval) Is AdvSectorTimeLineCrossing Or TypeOf aRawMessageList.Item(rval) Is SpeedTrapCrossingMessage)
                rval += 1
            End While
        Catch ex As Exception

        End Try
        Return rval
    End Function
End Class
