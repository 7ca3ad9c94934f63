Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports Xunit

''' <summary>
''' A flag as each vendor sends it, through the program's live connection (DataDistribution with
''' the registered protocol) to the session's track status.
''' </summary>
Public Class FlagFeedTests

    ''' <summary>
    ''' Binding to port 0 gets a free port from the OS. The probe is stopped so that the caller's
    ''' server can bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim lProbe As New TcpListener(IPAddress.Loopback, 0)
        lProbe.Start()
        Dim lPort = CType(lProbe.LocalEndpoint, IPEndPoint).Port
        lProbe.Stop()
        Return lPort
    End Function

    ''' <summary>Connects as Timing/Connect does and waits for the session to take anExpected.</summary>
    Private Shared Sub AssertSessionBecomes(anExpected As eTrackStatus, aParserType As Type, aConnection As SocketConnectionInformation, anOptions As Dictionary(Of String, String))
        ' Registers the protocols from DataDistribution's assembly. The protocol ID is found by
        ' parser type, and Single requires exactly one match.
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(DataDistribution).Assembly)
        Dim lProtocolID = CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.Single(Function(d) d.InterfaceType Is aParserType).ID
        Dim lData As New DataDistribution()
        Dim lConnectionCompleted As New Threading.ManualResetEventSlim()
        ' The scoreboard processing thread is started before the connection and stopped only after
        ' EndCommunication, so it brackets the whole connection.
        lData.StartScoreboardMessageProcessingThread()
        Try
            lData.StartCommunication(New List(Of SocketConnectionInformation) From {aConnection}, lProtocolID, False,
                                     New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(anOptions)), AddressOf lConnectionCompleted.Set)
            ' Polls the session's track status every 100 ms for up to 20 seconds. The assert then
            ' reports the status actually reached.
            Dim lDeadline = DateTime.Now.AddSeconds(20)
            Do Until lData.SessionInfo.GetTrackStatus() = anExpected OrElse DateTime.Now > lDeadline
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal(anExpected, lData.SessionInfo.GetTrackStatus())
        Finally
            ' As Main, which lets the user disconnect only once the connection attempt has completed.
            lConnectionCompleted.Wait(20000)
            lData.EndCommunication()
            lData.StopScoreboardMessageProcessingThread()
        End Try
    End Sub

    ''' <summary>A TCP feed on 127.0.0.1 that writes aLines once a client connects.</summary>
    Private Shared Function ServeLines(aLines As String()) As Integer
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lServer As New Threading.Thread(Sub()
                                                ' Serves exactly one client. All lines are sent in a
                                                ' single write with no separator added, so each line
                                                ' must carry its own terminator. The 20-second sleep
                                                ' keeps the socket open while the test polls. The
                                                ' listener is then stopped.
                                                Using lClient = lListener.AcceptTcpClient()
                                                    Dim lBytes = Text.Encoding.UTF8.GetBytes(String.Concat(aLines))
                                                    lClient.GetStream().Write(lBytes, 0, lBytes.Length)
                                                    Threading.Thread.Sleep(20000)
                                                End Using
                                                lListener.Stop()
                                            End Sub) With {.IsBackground = True}
        lServer.Start()
        ' The port is read from the running listener, not from a probe, so the port cannot change
        ' before the client connects.
        Return CType(lListener.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub AnF1RaceControlRedFlagMakesTheSessionRed()
        Dim lPort = FreePort()
        Dim lListener As New HttpListener()
        lListener.Prefixes.Add($"http://127.0.0.1:{lPort}/")
        lListener.Start()
        ' Same accept loop as the other SignalR tests. Handlers run on the pool because /connect
        ' blocks.
        Dim lServer As New Threading.Thread(Sub()
                                                While lListener.IsListening
                                                    Try
                                                        Dim lContext = lListener.GetContext()
                                                        Threading.ThreadPool.QueueUserWorkItem(Sub(s) AnswerSignalr(lContext, lListener))
                                                    Catch ex As Exception
                                                        Return
                                                    End Try
                                                End While
                                            End Sub) With {.IsBackground = True}
        lServer.Start()
        Try
            AssertSessionBecomes(eTrackStatus.Red, GetType(F1SignalrMessageParser), New SocketConnectionInformation($"http://127.0.0.1:{lPort}", -1, False), New Dictionary(Of String, String))
        Finally
            ' Stopping the listener ends the accept loop and the /connect handler's wait.
            lListener.Stop()
        End Try
    End Sub

    ''' <summary>The SignalR handshake; the Streaming hub then sends a race control red flag.</summary>
    Private Shared Sub AnswerSignalr(aContext As HttpListenerContext, aListener As HttpListener)
        Dim lPath = aContext.Request.Url.AbsolutePath
        ' Paths other than the three handled below keep this empty JSON object.
        Dim lJson As String = "{}"
        If lPath.EndsWith("/negotiate") Then
            lJson = "{""Url"":""/signalr"",""ConnectionToken"":""t"",""ConnectionId"":""c"",""KeepAliveTimeout"":20.0,""DisconnectTimeout"":30.0,""ConnectionTimeout"":110.0," &
                    """TryWebSockets"":false,""ProtocolVersion"":""1.5"",""TransportConnectTimeout"":5.0,""LongPollDelay"":0.0}"
        ElseIf lPath.EndsWith("/connect") Then
            aContext.Response.ContentType = "text/event-stream"
            aContext.Response.SendChunked = True
            ' After the marker and the init message, the Streaming hub sends RaceControlMessages.
            ' It carries one entry keyed "7" with category Flag, flag RED and scope Track, which
            ' must turn the session Red.
            Dim lEvents = Text.Encoding.UTF8.GetBytes("data: initialized" & vbLf & vbLf & "data: {""C"":""s-0"",""S"":1,""M"":[]}" & vbLf & vbLf &
                "data: {""C"":""d-1"",""M"":[{""H"":""Streaming"",""M"":""RaceControlMessages"",""A"":[{""Messages"":{""7"":{""Utc"":""2026-03-08T05:12:00"",""Lap"":12," &
                """Category"":""Flag"",""Flag"":""RED"",""Scope"":""Track"",""Message"":""RED FLAG""}}}]}]}" & vbLf & vbLf)
            aContext.Response.OutputStream.Write(lEvents, 0, lEvents.Length)
            aContext.Response.OutputStream.Flush()
            While aListener.IsListening
                Threading.Thread.Sleep(100)
            End While
            Return
        ElseIf lPath.EndsWith("/start") Then
            lJson = "{""Response"":""started""}"
        End If
        Dim lBytes = Text.Encoding.UTF8.GetBytes(lJson)
        aContext.Response.ContentType = "application/json"
        aContext.Response.OutputStream.Write(lBytes, 0, lBytes.Length)
        aContext.Response.Close()
    End Sub

    ''' <summary>
    ''' TSL lines start with Chr(15) and end with CR. An ActiveSession record sets up a green race,
    ''' then a Flag record of type FCY must turn the session FullCourseYellow.
    ''' </summary>
    <Fact>
    Public Sub ATslFcyFlagMakesTheSessionFullCourseYellow()
        ' Times in microseconds since 1970: the session went green at 10:00, the FCY came 20 minutes later.
        Dim lPort = ServeLines({
            Chr(15) & "DATA ActiveSession {""ID"":41,""Name"":""Race 1"",""Type"":""Race"",""State"":""Green"",""ActualStart"":""1773050400000000"",""LengthTime"":""3600000000""}" & vbCr,
            Chr(15) & "DATA Flag {""FlagType"":""FCY"",""Timestamp"":""1773051600000000""}" & vbCr})
        AssertSessionBecomes(eTrackStatus.FullCourseYellow, GetType(TSLProtocol), New SocketConnectionInformation("127.0.0.1", lPort, False), New Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' One "JSON:::" line carries a live flag event of type VIRTUAL_SAFETY_CAR. The "disable ssl"
    ''' option is set to "true", and ServeLines writes plain bytes with no TLS.
    ''' </summary>
    <Fact>
    Public Sub AnAlKamelPremiumVirtualSafetyCarMakesTheSessionVirtualSafetyCar()
        Dim lPort = ServeLines({
            "JSON:::{""timing"":{""liveEvents"":{""flag"":{""dayTime"":36600000,""type"":""VIRTUAL_SAFETY_CAR""}}}}" & vbCrLf})
        AssertSessionBecomes(eTrackStatus.VirtualSafetyCar, GetType(AlKamelPremiumProtocol), New SocketConnectionInformation("127.0.0.1", lPort, False),
                             New Dictionary(Of String, String) From {{"disable ssl", "true"}})
    End Sub

End Class
