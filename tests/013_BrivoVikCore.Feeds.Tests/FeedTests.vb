Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit
Imports InterfaceStatus = BrivoVik.Core.Definitions.Communication.eCommunicationInterfaceStatus

Public Class FeedTests

    ''' <summary>
    ''' Drains the shared queue every 20 ms until at least aCount messages are collected or 10
    ''' seconds pass. A Nothing batch is skipped. On timeout it returns what it has, so a shortfall
    ''' surfaces in the caller's asserts rather than as an exception here.
    ''' </summary>
    Private Shared Function WaitForMessages(aQueue As CommunicationInterfaceSharedMem, aCount As Integer) As List(Of BaseTimingMessage)
        Dim lResult As New List(Of BaseTimingMessage)
        Dim lEnd = DateTime.UtcNow.AddSeconds(10)
        While lResult.Count < aCount AndAlso DateTime.UtcNow < lEnd
            Dim lBatch = aQueue.GetMessagesFromQueue()
            If lBatch IsNot Nothing Then lResult.AddRange(lBatch)
            Thread.Sleep(20)
        End While
        Return lResult
    End Function

    ''' <summary>
    ''' Builds one table row's cells from (index, text) pairs. There are always 23 cells, indices 0
    ''' to 22, and unset ones hold "-". Cells(2, "7") therefore yields two "-" cells, then "7", then
    ''' twenty more "-". Arguments must come in pairs. An index above 22 or an odd argument count
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function Cells(ParamArray aPairs As Object()) As String
        ' VB arrays are declared by upper bound, so (22) gives 23 elements.
        Dim lCells(22) As String
        For i = 0 To 22
            lCells(i) = "-"
        Next
        For i = 0 To aPairs.Length - 1 Step 2
            lCells(CInt(aPairs(i))) = CStr(aPairs(i + 1))
        Next
        Return String.Concat(lCells.Select(Function(x) "<td>" & x & "</td>"))
    End Function

    <Fact>
    Public Sub VlnResultsPageReadByTheScrapeInterfaceGivesSessionCarDriverAndLapMessages()
        ' The car number is in cell 2, the class in 4, the name in 6 and the make in 12. Cell 9
        ' holds the lap, 8:30.123. Five sector times sit in the even cells 14 to 22, which is why
        ' five AdvSectorTimeLineCrossing messages are expected.
        Dim lRow = Cells(2, "7", 4, "SP9", 6, "Max Muster", 7, "3", 9, "8:30.123", 11, "0", 12, "Porsche", 14, "2:00.000", 16, "1:30.000", 18, "1:40.000", 20, "1:50.000", 22, "1:30.123")
        ' The session name sits in a span under six nested divs. The results table follows in the
        ' next div branch, with LFs around the row.
        Dim lPage = "<body><div><div><div><div><div><div><span>Rennen 1</span></div></div>" &
                    "<div><div><div><table><tbody>" & vbLf & "<tr>" & lRow & "</tr>" & vbLf & "</tbody></table></div></div></div>" &
                    "</div></div></div></div></body>"
        Dim lQueue As New CommunicationInterfaceSharedMem()
        ' The same shared queue is passed as both the first and the third constructor argument.
        ' The page is queued on it with ReceiveString before the interface starts.
        Dim lInterface As New HTMLScrapingInterface(lQueue, New VLNHTMLScrapeInterface(), lQueue)
        lQueue.ReceiveString(lPage)

        lInterface.StartInterface()
        ' Waits for 12 messages. The asserts below check only the message types of interest among
        ' them.
        Dim lMessages = WaitForMessages(lQueue, 12)
        lInterface.StopInterface()

        Dim lSession = lMessages.OfType(Of SessionInfoMessage).Single()
        Assert.Equal("Rennen 1", lSession.SessionDescription)
        ' The session description "Rennen 1" is expected to come out as eRace.
        Assert.Equal(eSessionType.eRace, lSession.SessionType)
        Dim lCompetitor = lMessages.OfType(Of CompetitorMessage).Single()
        Assert.Equal("7", lCompetitor.CompetitorID)
        Assert.Equal("SP9", lCompetitor.CategoryID)
        Assert.Equal("Porsche", lCompetitor.CarMake)
        Assert.Equal("Max Muster", lMessages.OfType(Of DriverMessage).Single().LastName)
        Assert.Equal(5, lMessages.OfType(Of AdvSectorTimeLineCrossing).Count())
        ' 510.123 is 8 × 60 + 30.123 from the "8:30.123" cell, compared to 3 decimal places.
        Assert.Equal(510.123, lMessages.OfType(Of BasicTimeCrossingMessage).Single().LapTime, 3)
    End Sub

    ''' <summary>
    ''' Sends RMonitor records over a real loopback TCP connection. The listener stays open here
    ''' because it plays the timing system's server.
    ''' </summary>
    <Fact>
    Public Sub RMonitorRecordsSentByAListenerArriveInTheSharedQueue()
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lQueue As New CommunicationInterfaceSharedMem()
        Dim lParser As New RMonitorProtocol()
        Dim lSocket As New ClientSocket(New SocketConnectionInformation("127.0.0.1", lPort, False), 5000, False, Encoding.UTF8, 0)
        ' Each received chunk is decoded as UTF-8, parsed with the socket's ID as the source, and
        ' added to the queue. A Nothing result adds nothing.
        AddHandler lSocket.HandleDataReceived, Sub(s, data)
                                                   Dim lMessages = lParser.ProcessSocketStream(Encoding.UTF8.GetString(data.ToArray()), lSocket.ID)
                                                   If lMessages IsNot Nothing Then lQueue.AddMessagesToQueue(lMessages.ToList())
                                               End Sub
        lSocket.ConnectToSocket()
        ' AcceptTcpClient blocks until a client connects, so ConnectToSocket must be called before
        ' it.
        Using lServer = lListener.AcceptTcpClient()
            ' A $B session record named "Race 1" and a $A competitor record for car "12" are sent,
            ' each ended by CRLF.
            Dim lData = Encoding.UTF8.GetBytes("$B,5,""Race 1""" & vbCrLf & "$A,""12"",""52474"",1,""Muster"",""Max"",""GER"",2" & vbCrLf)
            lServer.GetStream().Write(lData, 0, lData.Length)
            Dim lMessages = WaitForMessages(lQueue, 7)

            Assert.Equal("Race 1", lMessages.OfType(Of SessionInfoMessage).Single().SessionDescription)
            Dim lCompetitor = lMessages.OfType(Of CompetitorMessage).Single()
            Assert.Equal("12", lCompetitor.CompetitorID)
            ' Both name fields turn up as DriverMessage last names, in record order: "Muster" then
            ' "Max".
            Assert.Equal(New String() {"Muster", "Max"}, lMessages.OfType(Of DriverMessage).Select(Function(x) x.LastName).ToArray())
            ' One RawTextMessage is expected per record sent, which makes two.
            Assert.Equal(2, lMessages.OfType(Of RawTextMessage).Count())
        End Using
        lSocket.EndConnection()
        lListener.Stop()
    End Sub

    <Fact>
    Public Sub RMonitorSingleNameWithoutASpaceBecomesTheDriverAndShortRecordsAreDropped()
        Dim lParser As New RMonitorProtocol()

        ' One name without a space is taken whole as the driver's last name.
        Dim lSingle = lParser.ProcessSocketStream("$A,""12"",""52474"",1,"""",""Max"",""GER"",2" & vbCrLf, "test")
        ' A $A record with only two fields, and a line without a leading '$', must both yield no
        ' messages at all.
        Dim lShort = lParser.ProcessSocketStream("$A,""12""" & vbCrLf & "no dollar" & vbCrLf, "test")

        Assert.Equal("12", lSingle.OfType(Of CompetitorMessage).Single().CompetitorID)
        Assert.Equal("Max", lSingle.OfType(Of DriverMessage).Single().LastName)
        Assert.Empty(lShort)
    End Sub

    ''' <summary>
    ''' The AlKamel classic format separates fields with ';' and ends each record with '#', not a
    ''' newline. A single $ST record is expected to give a session with description "FP1" of type
    ''' Practice, plus one EventMessage.
    ''' </summary>
    <Fact>
    Public Sub AlKamelClassicRecordsSentByAListenerArriveInTheSharedQueue()
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lQueue As New CommunicationInterfaceSharedMem()
        Dim lParser As ISocketTSMessageParser = New AlKamelStandardProtocol()
        Dim lSocket As New ClientSocket(New SocketConnectionInformation("127.0.0.1", lPort, False), 5000, True, Encoding.UTF8, 0)
        AddHandler lSocket.HandleDataReceived, Sub(s, data)
                                                   Dim lMessages = lParser.ProcessSocketStream(Encoding.UTF8.GetString(data.ToArray()), lSocket.ID)
                                                   If lMessages IsNot Nothing Then lQueue.AddMessagesToQueue(lMessages.ToList())
                                               End Sub
        lSocket.ConnectToSocket()
        Using lServer = lListener.AcceptTcpClient()
            Dim lData = Encoding.UTF8.GetBytes("$ST;1;Spa 6h;Free practice;FP1;14/12/2026;10:00:00;1#")
            lServer.GetStream().Write(lData, 0, lData.Length)
            Dim lMessages = WaitForMessages(lQueue, 3)

            Dim lSession = lMessages.OfType(Of SessionInfoMessage).Single()
            Assert.Equal("FP1", lSession.SessionDescription)
            Assert.Equal(eSessionType.Practice, lSession.SessionType)
            Assert.Single(lMessages.OfType(Of EventMessage))
        End Using
        lSocket.EndConnection()
        lListener.Stop()
    End Sub

    <Fact>
    Public Sub AlKamelClassicShortRecordIsDroppedAndAServerErrorIsRaised()
        Dim lParser As ISocketTSMessageParser = New AlKamelStandardProtocol()
        Dim lErrors As New List(Of String)
        AddHandler lParser.ErrorReceivedFromTSServer, Sub(s, e) lErrors.Add(e.MessageFromServer)

        ' "$ST;1#" is too short to become a session. "$ERROR;Bad login#" raises
        ' ErrorReceivedFromTSServer with the text after the tag. One RawTextMessage must still
        ' come back.
        Dim lMessages = lParser.ProcessSocketStream("$ST;1#$ERROR;Bad login#", "test")

        Assert.IsType(Of RawTextMessage)(lMessages.Single())
        Assert.Equal(New String() {"Bad login"}, lErrors.ToArray())
    End Sub

    ''' <summary>
    ''' The $PI record carries two names followed by empty fields. It must yield exactly two
    ''' drivers, and none of the empty fields may add a Nothing entry to the list.
    ''' </summary>
    <Fact>
    Public Sub AlKamelClassicDriverRecordGivesItsDriversAndNoEmptyEntry()
        Dim lParser As ISocketTSMessageParser = New AlKamelStandardProtocol()

        Dim lMessages = lParser.ProcessSocketStream("$PI;1;7;7;7;SMITH John;DOE Jane;;;x;GT3#", "test")

        Assert.DoesNotContain(Nothing, lMessages)
        Assert.Equal(2, lMessages.OfType(Of DriverMessage).Count())
    End Sub

    <Fact>
    Public Sub ImsaTrackWhosePitExitEndsNoTrackSectorIsReadWithoutHanging()
        Dim lParser As New ImsaEnhancedRMonitorProtocol3sectors(New CommunicationInterfaceOptions(New Collections.ObjectModel.ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))
        ' The track has sectors S01 (L1 to L2), S02 (L2 to L3) and S03 (L3 to L1), plus LAP, SP1
        ' and a PIT section from L3 to L9. No track sector ends at L9.
        Dim lLine = "$T,Track,1,3000,3,S01,L1,L2,1000,S02,L2,L3,1000,S03,L3,L1,1000,LAP,L1,L1,3000,PIT,L3,L9,500,SP1,L2,L3,100" & vbCrLf

        ' Parsing runs on a task so that an endless loop shows up as Wait returning False after 3
        ' seconds, instead of blocking the test run.
        Dim lRead = Task.Run(Function() lParser.ProcessSocketStream(lLine, "test"))

        Assert.True(lRead.Wait(3000))
        Assert.Single(lRead.Result.OfType(Of AdvTrackInformationMessage))
    End Sub

    ''' <summary>
    ''' The header row has no sector columns, so the last lap 1:30.000 becomes the only crossing. It
    ''' lands on timeline "1" with a sector time of 90 seconds.
    ''' </summary>
    <Fact>
    Public Sub BrazilPageWithoutSectorColumnsGivesOneSectorCrossingPerLap()
        Dim lPage = "<body><h1>Live</h1><h1>Corrida 1</h1><table>" & vbLf & "<tbody><tr><td>#</td><td>Name</td><td>Last Lap</td></tr>" &
                    "<tr><td>7</td><td>Max Muster</td><td>1:30.000</td></tr></tbody></table></body>"

        Dim lMessages = New BrazilHTMLScrapeInterface().ProcessHTMLPage(lPage)

        Dim lCrossing = lMessages.OfType(Of AdvSectorTimeLineCrossing).Single()
        Assert.Equal("1", lCrossing.TimelineNumber)
        Assert.Equal(90.0, lCrossing.SectorTime, 3)
    End Sub

    ''' <summary>
    ''' Wraps rows in a TCR China style page. An event and session header table comes first, then a
    ''' results table with car, driver and last-lap columns and S1 to S3, each header cell on its
    ''' own line.
    ''' </summary>
    Private Shared Function TCRChinaPage(aRows As String) As String
        Return "<body><div><div>TCR</div><div><fieldset><table><tbody><tr><th>Event</th><th><span>TCR China</span></th></tr><tr><th></th></tr>" &
               "<tr><th>Session</th><th><span>Race 1</span></th></tr></tbody></table></fieldset><h4><label><span>10:00</span></label></h4>" &
               "<div></div><div><table><thead><tr>" & vbLf & "<th>车号</th>" & vbLf & "<th>车手</th>" & vbLf & "<th>上圈时间</th>" & vbLf &
               "<th>S1</th>" & vbLf & "<th>S2</th>" & vbLf & "<th>S3</th>" & vbLf & "</tr></thead><tbody>" & aRows & "</tbody></table></div></div></div></body>"
    End Function

    <Fact>
    Public Sub TCRChinaRowWithSpacesBetweenCellsGivesTheCarAndItsPitExitOnce()
        Dim lParser As New TCRChinaMessageParser()
        ' Each row has LFs between its cells, a varying last-lap cell, and 30.000 in all three
        ' sector cells.
        Dim lRow = Function(aLast As String) "<tr>" & vbLf & "<td>7</td>" & vbLf & "<td>Max Muster</td>" & vbLf & "<td>" & aLast & "</td>" & vbLf &
                                              "<td>30.000</td>" & vbLf & "<td>30.000</td>" & vbLf & "<td>30.000</td>" & vbLf & "</tr>"

        ' A last-lap cell reading "pit" is expected to give one PitInMessage.
        Dim lFirst = lParser.ProcessHTMLPage(TCRChinaPage(lRow("pit")))

        Assert.Equal("7", lFirst.OfType(Of CompetitorMessage).Single().CompetitorID)
        Assert.Equal("Max Muster", lFirst.OfType(Of DriverMessage).Single().LastName)
        Assert.Single(lFirst.OfType(Of PitInMessage))
        ' The page keeps showing the pit-out word for a while; the car left the pits once.
        Assert.Single(lParser.ProcessHTMLPage(TCRChinaPage(lRow("pit out"))).OfType(Of PitOutMessage))
        ' The same parser instance is reused, so its state from the previous page keeps a repeated
        ' "pit out" from raising a second PitOutMessage.
        Assert.Empty(lParser.ProcessHTMLPage(TCRChinaPage(lRow("pit out"))).OfType(Of PitOutMessage))
    End Sub

    <Fact>
    Public Sub FimEwcReplayBatchWithOnlyALastStringGivesOnlyItsOwnMessages()
        Dim lParser As New FIMEWCMessageParser(Nothing)
        ' The FIRST batch loads the session list and its result is not checked. The later LAST
        ' batches depend on it having run on this same parser.
        lParser.ProcessDatabaseStream("[{""session_id"":5,""folder_name"":""Le Mans"",""race_name"":""Race"",""race_type"":0,""last_update"":1}]", "FIRST")
        ' The first LAST batch, with data_id 1, is expected to produce the session info.
        Assert.Single(lParser.ProcessDatabaseStream("{""data_id"":1,""race_flag"":""GREEN FLAG"",""elapsed_time"":60000}", "LAST").OfType(Of SessionInfoMessage))

        Dim lMessages = lParser.ProcessDatabaseStream("{""data_id"":2,""race_flag"":""GREEN FLAG"",""elapsed_time"":61000}", "LAST")

        Assert.Empty(lMessages.OfType(Of SessionInfoMessage))
        ' A later LAST batch must not repeat the session info. Its elapsed_time of 61000 becomes a
        ' heartbeat session time of 61.0, which is consistent with milliseconds divided by 1000.
        Assert.Equal(61.0, lMessages.OfType(Of HeartbeatMessage).Single().SessionTime, 3)
    End Sub

    ''' <summary>A Time Service timing system connecting in to the socket server interface on a free port.</summary>
    Private Shared Function StartSocketServer(aReceiver As CollectingReceiver, ByRef aPort As Integer) As SocketServerCommunicationInterface
        ' Probes for a free port, then starts the socket server interface there with the
        ' TimeServiceNL parser. The port is returned through aPort so the test's TCP client can
        ' connect in.
        Dim lProbe As New TcpListener(IPAddress.Loopback, 0)
        lProbe.Start()
        aPort = CType(lProbe.LocalEndpoint, IPEndPoint).Port
        lProbe.Stop()
        Dim lInterface As New SocketServerCommunicationInterface(aReceiver, New TimeServiceNL(), New SocketConnectionInformation("127.0.0.1", aPort, False))
        lInterface.StartInterface()
        Return lInterface
    End Function

    ''' <summary>
    ''' Writes one record in two reads, cut inside the two-byte UTF-8 "ö". The 500 ms pause keeps
    ''' the halves apart. The single RawTextMessage must equal the whole line, so the split byte
    ''' cannot be lost or decoded on its own.
    ''' </summary>
    <Fact>
    Public Sub SocketServerKeepsAUtf8CharacterSplitAcrossTwoReads()
        Dim lReceiver As New CollectingReceiver()
        Dim lPort As Integer
        Dim lInterface = StartSocketServer(lReceiver, lPort)
        Try
            Using lClient As New TcpClient()
                lClient.Connect(IPAddress.Loopback, lPort)
                Dim lLine = "DataID=3,EnrollmentID=7,DriverID=1,NameF=Jörg,NameL=Müller"
                Dim lBytes = Encoding.UTF8.GetBytes(lLine & vbCrLf)
                ' The count of bytes up to and including "J" ends just before "ö". Adding 1 cuts
                ' after the first of its two bytes.
                Dim lSplit = Encoding.UTF8.GetByteCount("DataID=3,EnrollmentID=7,DriverID=1,NameF=J") + 1 'inside the two bytes of the o umlaut
                lClient.GetStream().Write(lBytes, 0, lSplit)
                Thread.Sleep(500)
                lClient.GetStream().Write(lBytes, lSplit, lBytes.Length - lSplit)

                Assert.True(lReceiver.WaitFor(Function(m) m.OfType(Of RawTextMessage).Any()))
                Assert.Equal(lLine, lReceiver.GetMessagesFromQueue().OfType(Of RawTextMessage).Single().MessageString)
            End Using
        Finally
            lInterface.StopInterface()
        End Try
    End Sub

    ''' <summary>
    ''' A client connecting must move the first connection status to Connected. Its disconnect must
    ''' move the status back to Connecting, not to a stopped state. Each change is polled for up to
    ''' 10 seconds.
    ''' </summary>
    <Fact>
    Public Sub SocketServerGoesBackToConnectingWhenItsOnlyClientDisconnects()
        Dim lReceiver As New CollectingReceiver()
        Dim lPort As Integer
        Dim lInterface = StartSocketServer(lReceiver, lPort)
        Dim lStatus = Function() lInterface.ConnectionStatus(0).ConnectionStatus
        Try
            Dim lClient As New TcpClient()
            lClient.Connect(IPAddress.Loopback, lPort)
            Dim lDeadline = DateTime.UtcNow.AddSeconds(10)
            Do Until lStatus() = eCommunicationInterfaceStatus.Connected OrElse DateTime.UtcNow > lDeadline
                Thread.Sleep(50)
            Loop
            Assert.Equal(eCommunicationInterfaceStatus.Connected, lStatus())

            lClient.Close()
            lDeadline = DateTime.UtcNow.AddSeconds(10)
            Do Until lStatus() = eCommunicationInterfaceStatus.Connecting OrElse DateTime.UtcNow > lDeadline
                Thread.Sleep(50)
            Loop
            Assert.Equal(eCommunicationInterfaceStatus.Connecting, lStatus())
        Finally
            lInterface.StopInterface()
        End Try
    End Sub

    ''' <summary>
    ''' Runs of two and three blank lines come before and between the records. Both stream parsers
    ''' must skip them and still read every record, in order.
    ''' </summary>
    <Fact>
    Public Sub TimeServiceStreamsReadTheLinesAfterARunOfBlankLines()
        Dim lNL = New TimeServiceNL().ProcessSocketStream(vbCrLf & vbCrLf & "DataID=2,EnrollmentID=70,StartNumber=""7""" & vbCrLf & vbCrLf & vbCrLf & "DataID=2,EnrollmentID=71,StartNumber=""8""" & vbCrLf, "test")
        Assert.Equal({"7", "8"}, lNL.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID))

        Dim lTeamStream = New TimeServiceTeamStreamInterface().ProcessSocketStream(vbCrLf & vbCrLf & "<session><name>Spa</name></session>" & vbCrLf & vbCrLf & vbCrLf & "<session><name>Zolder</name></session>" & vbCrLf, "test")
        Assert.Equal({"Spa", "Zolder"}, lTeamStream.OfType(Of SessionInfoMessage).Select(Function(s) s.SessionDescription))
    End Sub

    ''' <summary>
    ''' The session record defines loop FL with function F and enrolls id 70 in class GT3 with no
    ''' number. The pass for eid 70 carries nr 7, and the loop crossing must keep that 7.
    ''' </summary>
    <Fact>
    Public Sub TimeServiceTeamStreamPassOfACarEnrolledWithoutANumberKeepsItsOwnNumberAndNoFalseSplit()
        Dim lParser As New TimeServiceTeamStreamInterface(New CommunicationInterfaceOptions(New Collections.ObjectModel.ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))
        ' One minute after the session's start value, expressed as milliseconds since the Unix
        ' epoch, which is the form the pass's ms field takes.
        Dim lPassMs = (New DateTime(2026, 12, 15, 10, 1, 0) - New DateTime(1970, 1, 1)).TotalMilliseconds
        lParser.ProcessSocketStream("<session><name>Spa</name><start>15.12.2026 10:00:00</start><loop><id>1</id><name>FL</name><func>F</func></loop><enrollment><id>70</id><class>GT3</class></enrollment></session>" & vbCrLf, "test")

        ' The finish loop closes no section, so its interval time is no sector time.
        Dim lMessages = lParser.ProcessSocketStream($"<pass><nr>7</nr><eid>70</eid><ms>{lPassMs}</ms><loop>FL</loop><inttime>60.000</inttime></pass>" & vbCrLf, "test")

        Assert.Equal("7", lMessages.OfType(Of LoopCrossingMessage).Single().CompetitorNumber)
        Assert.Empty(lMessages.OfType(Of AdvSectorTimeLineCrossing))
    End Sub

    <Fact>
    Public Sub Vln9SectorsPageWithLineBreaksBetweenRowsAndCellsGivesItsCarAndBestLap()
        ' Declares 31 cells, indices 0 to 30.
        Dim lCells(30) As String
        For i = 0 To 30
            ' The even cells from 14 to 30 are nine cells, each holding 1:00.000. This gives the
            ' nine AdvSectorTimeLineCrossing messages asserted below.
            lCells(i) = If(i >= 14 AndAlso i Mod 2 = 0, "1:00.000", "-")
        Next
        ' Cells 9 and 10 both hold 8:30.123. The expected best lap of 510.123 is 8 × 60 + 30.123.
        lCells(2) = "7" : lCells(4) = "SP9" : lCells(6) = "Max Muster" : lCells(9) = "8:30.123" : lCells(10) = "8:30.123" : lCells(11) = "0" : lCells(12) = "Porsche"
        ' Cells are joined with LFs, so the scraper must read cells separated by line breaks.
        Dim lRow = String.Join(vbLf, lCells.Select(Function(x) "<td>" & x & "</td>"))
        Dim lPage = "<div id=""root""><div><div><div><div><div><h1>Rennen 1</h1></div></div>" &
                    "<div><div><div><table><tbody>" & vbLf & "<tr>" & lRow & "</tr>" & vbLf & "</tbody></table></div></div></div></div></div></div></div>"

        Dim lMessages = New VLNHTMLScrapeInterface9Sectors().ProcessHTMLPage(lPage)

        Assert.Equal("7", lMessages.OfType(Of CompetitorMessage).Single().CompetitorID)
        Assert.Equal(9, lMessages.OfType(Of AdvSectorTimeLineCrossing).Count())
        Assert.Equal(510.123, lMessages.OfType(Of LaptimeResultsUpdateMessage).Single().BestLaptime, 3)
    End Sub

    <Fact>
    Public Sub ElmsPageRowWithABestLapGivesItsBestLapTime()
        ' The row built by Cells has car "7" in cell 1, class in cell 3 and the best lap 1:40.000
        ' in cell 11. 1:40.000 is the 100.0 seconds asserted below.
        Dim lPage = "<body><div><div></div><div></div><div><div><h1>Live on ELMS / Race 1</h1><div></div><div></div>" &
                    "<div><div><div></div><div></div><div></div><div><div><table><tbody><tr>" & Cells(1, "7", 3, "LMP2", 11, "1:40.000") & "</tr></tbody></table>" &
                    "</div></div></div></div></div></div></div></body>"

        Dim lMessages = New ELMSHTMLScrapeInterface().ProcessHTMLPage(lPage)

        Assert.Equal("7", lMessages.OfType(Of CompetitorMessage).Single().CompetitorID)
        Assert.Equal(100.0, lMessages.OfType(Of LaptimeResultsUpdateMessage).Single().BestLaptime, 3)
    End Sub

    <Fact>
    Public Sub SuperTaikyuPageWithASessionNameButNoScoreboardYetGivesTheSessionAndAHeartbeat()
        ' Only a session title and a flag image are present, with no scoreboard. "Race 1" is
        ' expected to give a Race session, and green_on.png a Green track status on the heartbeat.
        Dim lPage = "<body><article><div>Race 1</div></article><div></div><div><img src=""pages/images/green_on.png""></div></body>"

        Dim lMessages = New SuperTaikyuHTMLScrapeInterface().ProcessHTMLPage(lPage)

        Assert.Equal(eSessionType.Race, lMessages.OfType(Of SessionInfoMessage).Single().SessionType)
        Assert.Equal(eTrackStatus.Green, lMessages.OfType(Of HeartbeatMessage).Single().TrackStatus)
    End Sub

    <Fact>
    Public Sub ValraViaAlternatePageWithACarWithoutALapYetGivesEveryCar()
        ' Builds one leaderboard row from divs with datatable classes. An empty last lap gets 0 in
        ' the laps cell, and any other value gets 1.
        Dim lRow = Function(aNumber As String, aLastLap As String) "<div class=""datatable-row""><div class=""datatable-cell-display-number"">" & aNumber & "</div>" &
                       "<div class=""datatable-cell-competitor"">Team " & aNumber & "</div><div class=""datatable-cell-last-lap-time"">" & aLastLap & "</div>" &
                       "<div class=""datatable-cell-laps"">" & If(aLastLap = "", "0", "1") & "</div></div>"
        Dim lPage = "<body><div class=""session-name"">Practice 1</div><div class=""leaderboard-table"">" & lRow("7", "") & lRow("8", "1:30.000") & "</div></body>"

        Dim lMessages = New ValraViaHTMLScrapeInterface(Nothing).ProcessHTMLPage(lPage)

        ' Car 7 has no lap yet but must still be listed. Only car 8's 1:30.000 yields a crossing,
        ' of 90 seconds.
        Assert.Equal({"7", "8"}, lMessages.OfType(Of CompetitorMessage).Select(Function(x) x.CompetitorID))
        Assert.Equal(90.0, lMessages.OfType(Of BasicTimeCrossingMessage).Single().LapTime, 3)
    End Sub

    <Fact>
    Public Sub X2ReplayWithoutInPitFinishLinesCountsLapsPastMidnight()
        ' A unique folder under the temp path, deleted recursively in the Finally block.
        Dim lFolder = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Feeds.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lFolder)
        Try
            File.WriteAllText(Path.Combine(lFolder, "x2.json"), "{""StartFinishLines"":[""SF""]}")
            ' Each CSV row fills only the time, the car and the sixth column, which names the
            ' line. SF is configured as the start-finish line.
            File.WriteAllLines(Path.Combine(lFolder, "replay.csv"), {"""22:59:00.000"",""7"",,,,""SF""", """23:10:00.000"",""7"",,,,""SF""", """0:20:00.000"",""7"",,,,""SF"""})
            Dim lParser As New X2MessageParser(New CommunicationInterfaceOptions(New Collections.ObjectModel.ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {
                {"X2 Config File Path", Path.Combine(lFolder, "x2.json")}, {"Session Start Time", "2026-12-14 23:00:00"}})))

            ' With the session start at 23:00:00, the rows give -60 s (22:59), 600 s (23:10) and
            ' 4800 s (0:20). The last value is 80 minutes on, so a time of day before the start is
            ' counted into the next day, not the same day.
            Dim lMessages = lParser.ParseFile(Path.Combine(lFolder, "replay.csv"))

            Assert.Equal({-60.0, 600.0, 4800.0}, lMessages.OfType(Of BasicTimeCrossingMessage).Select(Function(x) Math.Round(x.SessionTime, 3)))
        Finally
            Directory.Delete(lFolder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Starting and stopping must each raise ConnectionStatusChanged once, giving Connected then
    ''' NotConnected. Single also requires every event to carry exactly one status.
    ''' </summary>
    <Fact>
    Public Sub RFactor2InterfaceTellsItsSubscribersWhenItStartsAndStops()
        Dim lInterface As New rF2Interface(New CommunicationInterfaceSharedMem(), New rF2MessageParser(), Nothing)
        Dim lStatuses As New List(Of InterfaceStatus)
        AddHandler lInterface.ConnectionStatusChanged, Sub(s, e) lStatuses.Add(e.Statuses.Single().ConnectionStatus)

        lInterface.StartInterface()
        lInterface.StopInterface()

        Assert.Equal(New List(Of InterfaceStatus) From {InterfaceStatus.Connected, InterfaceStatus.NotConnected}, lStatuses)
    End Sub

End Class
