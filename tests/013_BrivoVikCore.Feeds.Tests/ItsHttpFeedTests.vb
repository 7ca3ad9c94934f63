Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The ITS feed: HttpEndPointCommunicationInterface carries ITSMessageParser's requests to a small
''' HTTP server on 127.0.0.1 that serves the ITS API's JSON.
''' </summary>
Public Class ItsHttpFeedTests

    ''' <summary>
    ''' Port 0 makes the OS pick an unused loopback port; the probe is stopped at once so that the
    ''' HttpListener below can register that same port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Answers GetLatestSession with one session, the configuration with none, and every data
    ''' list with no rows; each request path (with its body) is noted.
    ''' </summary>
    Private Shared Sub Serve(listener As HttpListener, requests As List(Of String))
        ' The loop runs until the test calls listener.Stop, which also ends the blocking
        ' GetContext call below.
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                ' GetContext blocks until a request arrives; once the listener is stopped it
                ' throws, and the Catch returns so the background server thread ends.
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim body As String
            ' The body is read before answering so the test can later check what the parser
            ' posted, such as the session id sent with RetrieveConfiguration.
            Using reader As New StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim path = context.Request.Url.AbsolutePath
            ' The server thread adds to this list while the test thread reads it, so both sides
            ' lock the same list.
            SyncLock requests
                requests.Add(path & " " & body)
            End SyncLock
            Dim json As String
            ' GetLatestSession gets one session whose id is the string "12", RetrieveConfiguration
            ' gets a null configuration, and every other path gets an empty array, so data polls
            ' yield no rows.
            If path.StartsWith("/GetLatestSession/") Then
                json = "{""session_id"":""12"",""folder_name"":""Spa 2024"",""race_name"":""Race 1"",""race_type"":0}"
            ElseIf path = "/RetrieveConfiguration" Then
                json = "{""cfg"":null}"
            Else
                json = "[]"
            End If
            Dim bytes = Text.Encoding.UTF8.GetBytes(json)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ' Closing the response sends it and ends the exchange; the client would otherwise keep
            ' waiting for the body to finish.
            context.Response.Close()
        End While
    End Sub

    <Fact>
    Public Sub PolledSessionBecomesEventAndSessionMessages()
        Dim port = FreePort()
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim requests As New List(Of String)
        ' IsBackground keeps a server still blocked in GetContext from holding the test process
        ' open.
        Dim server As New Threading.Thread(Sub() Serve(listener, requests)) With {.IsBackground = True}
        server.Start()

        ' ChampionshipId, SeasonId and EventId reappear, in that order, as the GetLatestSession
        ' path asserted below: /GetLatestSession/C1/2024/E5.
        Dim settings As New Dictionary(Of String, String) From {{"ApiKey", "k"}, {"ChampionshipId", "C1"}, {"SeasonId", "2024"}, {"EventId", "E5"}, {"SessionId", "auto"}}
        Dim parser As New ITSMessageParser(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(settings)))
        Dim receiver As New CollectingReceiver()
        Dim feed As New HttpEndPointCommunicationInterface(receiver, New SocketConnectionInformation($"http://127.0.0.1:{port}", port, False), parser)
        feed.StartInterface()
        Try
            ' Assert.True fails the test if WaitFor gives up before any SessionInfoMessage has
            ' been collected.
            Assert.True(receiver.WaitFor(Function(m) m.OfType(Of SessionInfoMessage).Any()))
            Dim messages = receiver.GetMessagesFromQueue()
            Assert.Equal("Spa 2024", messages.OfType(Of EventMessage).Single().EventName)
            Assert.Equal("Race 1", messages.OfType(Of SessionInfoMessage).Single().SessionDescription)
            ' Without a configuration the parser still sends a track.
            Assert.Single(messages.OfType(Of AdvTrackInformationMessage))
            SyncLock requests
                ' The first recorded request must be the session lookup; the trailing space is the
                ' separator that Serve puts between the path and the body.
                Assert.StartsWith("/GetLatestSession/C1/2024/E5 ", requests(0))
                ' The server sent session_id as the string "12", and this checks that the parser
                ' posts it back as the number 12.
                Assert.Contains(requests, Function(r) r.StartsWith("/RetrieveConfiguration ") AndAlso r.Contains("""session_id"":12"))
            End SyncLock
        Finally
            ' Stopping the listener makes GetContext throw, which ends the server thread.
            feed.StopInterface()
            listener.Stop()
        End Try
    End Sub
End Class
