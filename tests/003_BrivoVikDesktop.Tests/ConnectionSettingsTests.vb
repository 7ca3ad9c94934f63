Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' Timing/Connect's path from a championship's connection grid, as its editor writes it, through
''' Main's endpoint list and the protocol factory to a feed server on 127.0.0.1.
''' </summary>
Public Class ConnectionSettingsTests

    ''' <summary>The registries as the program's start fills them (no plug-ins).</summary>
    Private Shared Sub FillRegistries()
        ' Calls MainModule's non-public shared FillRegistries through reflection with an empty
        ' plug-in dictionary, so the factory holds only what the program's start registers; each
        ' test calls it before looking up any definition.
        GetType(Main).Assembly.GetType("BrivoVik.Desktop.MainModule").GetMethod("FillRegistries", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {New Dictionary(Of Guid, PlugInInformation)})
    End Sub

    Private Shared Function Grid(ParamArray aRows As String()) As List(Of KeyValuePair(Of String))
        Dim lRows As New List(Of KeyValuePair(Of String))
        For i = 0 To aRows.Length - 1 Step 2
            lRows.Add(New KeyValuePair(Of String) With {.Key = aRows(i), .Value = aRows(i + 1)})
        Next
        Return lRows
    End Function

    Private Shared Function Definition(aType As Type) As CommunicationInterfaceDefinition
        ' Single throws when no definition, or more than one, has that interface type, so a parser
        ' registered twice fails here instead of later.
        Return CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.Single(Function(d) d.InterfaceType Is aType)
    End Function

    <Fact>
    Public Sub WebsocketSignalrAndHtmlEndpointsAreReadUnderTheEditorsKeys()
        FillRegistries()
        ' A RaceNow! websocket server (the plain handshake, then one text frame) that sends its session.
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint, so runs
        ' on the same machine do not clash.
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lServer As New Thread(Sub()
                                      Try
                                          Using lClient = lListener.AcceptTcpClient()
                                              Dim lStream = lClient.GetStream()
                                              Dim lReader As New StreamReader(lStream)
                                              Dim lKey = ""
                                              Dim lLine = lReader.ReadLine()
                                              ' Reads the request's header lines up to the blank
                                              ' line that ends them, keeping only the client's
                                              ' key; the prefix is 18 characters, so Substring(18)
                                              ' leaves the value, trimmed of the space after the
                                              ' colon.
                                              While lLine <> ""
                                                  If lLine.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase) Then lKey = lLine.Substring(18).Trim()
                                                  lLine = lReader.ReadLine()
                                              End While
                                              ' The accept value is the Base64 of the SHA-1 hash
                                              ' of the client's key joined with the fixed GUID the
                                              ' WebSocket handshake defines; the client checks it
                                              ' and drops the connection if it does not match.
                                              Dim lAccept = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(lKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                                              Dim lData = Text.Encoding.ASCII.GetBytes($"HTTP/1.1 101 Switching Protocols{vbCrLf}Upgrade: websocket{vbCrLf}Connection: Upgrade{vbCrLf}Sec-WebSocket-Accept: {lAccept}{vbCrLf}{vbCrLf}")
                                              lStream.Write(lData, 0, lData.Length)
                                              Dim lText = Text.Encoding.UTF8.GetBytes("{""type"":""S"",""DESCR_E"":""Race 1"",""RACE_TYPE"":""R""}")
                                              ' &H81 marks a final text frame; the second byte
                                              ' holds the length directly with no mask bit, which
                                              ' the framing allows only for payloads of up to 125
                                              ' bytes, as this one is.
                                              lData = New Byte() {&H81, CByte(lText.Length)}.Concat(lText).ToArray()
                                              lStream.Write(lData, 0, lData.Length)
                                              ' Keeps the connection open while the client reads,
                                              ' instead of closing it right after the frame is
                                              ' written.
                                              Thread.Sleep(10000)
                                          End Using
                                      Catch ex As Exception
                                      End Try
                                  End Sub) With {.IsBackground = True}
        lServer.Start()

        Dim lRaceNow = Definition(GetType(RaceNowMessageParser)).ID
        Dim lEndpoints = Main.GetListOfSocketConnectionInformation(Grid("URL", $"ws://127.0.0.1:{lPort}/"), lRaceNow)
        ' The SignalR and HTML scraper endpoints are only read here, under the URL and Website
        ' keys, and never connected; each Host must be the grid's value unchanged.
        Assert.Equal("http://127.0.0.1:9/signalr", Main.GetListOfSocketConnectionInformation(Grid("URL", "http://127.0.0.1:9/signalr"), Definition(GetType(F1SignalrMessageParser)).ID).Single().Host)
        Assert.Equal("http://127.0.0.1:9/results", Main.GetListOfSocketConnectionInformation(Grid("Website", "http://127.0.0.1:9/results"), Definition(GetType(VLNHTMLScrapeInterface)).ID).Single().Host)

        Dim lQueue As New CommunicationInterfaceSharedMem()
        ' The same shared-memory object is passed as both of the first two arguments, and the test
        ' reads the parsed messages back from it below.
        Dim lFeed = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(lQueue, lQueue, lEndpoints, lRaceNow, New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))
        lFeed.StartInterface()
        Try
            Dim lMessages As New List(Of BaseTimingMessage)
            Dim lEnd = DateTime.Now.AddSeconds(10)
            ' Polls every 50 ms for up to 10 seconds; a Nothing from the queue counts as no
            ' messages.
            While Not lMessages.OfType(Of SessionInfoMessage).Any() AndAlso DateTime.Now < lEnd
                lMessages.AddRange(If(lQueue.GetMessagesFromQueue(), New List(Of BaseTimingMessage)))
                Thread.Sleep(50)
            End While
            Assert.Equal("Race 1", lMessages.OfType(Of SessionInfoMessage).Single().SessionDescription)
        Finally
            ' Stops the feed and the listener even when the wait or the assert fails; the server
            ' runs on a background thread, so it does not keep the test process alive.
            lFeed.StopInterface()
            lListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SwissTimingFtpConnectsWithTheFtpClientOfItsGrid()
        FillRegistries()
        Dim lSwissTiming = New Guid("{AEFE3427-02CB-4818-AA14-F8C801193CA9}")
        ' The fixed ID is checked first against the SwissTiming FTP parser, so a wrong registry
        ' fails here and not at the connection.
        Assert.Equal(GetType(SwissTimingFtpMessageParser), CommunicationInterfaceFactory.GetProtocolDefinition(lSwissTiming).InterfaceType)

        ' An FTP server that takes the login and answers the rest plainly.
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lServer As New Thread(Sub()
                                      Try
                                          Using lClient = lListener.AcceptTcpClient(), lReader As New StreamReader(lClient.GetStream()), lWriter As New StreamWriter(lClient.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                              lWriter.WriteLine("220 ready")
                                              Dim lLine = lReader.ReadLine()
                                              While lLine IsNot Nothing
                                                  Dim lCommand = lLine.Split(" "c)(0).ToUpperInvariant()
                                                  ' Answers USER with 331, PASS with 230, PWD with 257
                                                  ' and the root folder, FEAT with 211 and any other
                                                  ' command with 502; the loop ends when the client
                                                  ' closes and ReadLine returns Nothing.
                                                  lWriter.WriteLine(If(lCommand = "USER", "331 password", If(lCommand = "PASS", "230 in", If(lCommand = "PWD", "257 ""/""", If(lCommand = "FEAT", "211 no features", "502 no")))))
                                                  lLine = lReader.ReadLine()
                                              End While
                                          End Using
                                      Catch ex As Exception
                                      End Try
                                  End Sub) With {.IsBackground = True}
        lServer.Start()

        ' The grid holds the rows the editor writes for this protocol, including the FTP Client
        ' row whose value picks the client.
        Dim lEndpoints = Main.GetListOfSocketConnectionInformation(Grid("Host", "127.0.0.1", "Port", lPort.ToString(), "Username", "timing", "Password", "secret", "FTP Client", "fluent"), lSwissTiming)
        Dim lQueue As New CommunicationInterfaceSharedMem()
        Dim lFeed = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(lQueue, lQueue, lEndpoints, lSwissTiming, New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"FTP Directory", "/race"}})))
        Try
            lFeed.StartInterface()
            ' The status is read as soon as StartInterface returns, with no waiting, so the login
            ' has to be complete by then.
            Assert.Equal(eCommunicationInterfaceStatus.Connected, lFeed.ConnectionStatus.Single().ConnectionStatus)
        Finally
            lFeed.StopInterface()
            lListener.Stop()
        End Try
    End Sub

End Class
