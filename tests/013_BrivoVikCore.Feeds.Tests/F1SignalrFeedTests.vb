Imports Newtonsoft.Json.Linq
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' F1 SignalR as Timing/Connect makes it: the registered protocol, the factory's SignalR interface
''' and a small SignalR server on 127.0.0.1 (negotiate, server-sent events, start) that invokes the
''' Streaming hub's DriverList method.
''' </summary>
Public Class F1SignalrFeedTests

    ''' <summary>
    ''' Plays the server side of the SignalR handshake, choosing the reply by the path's ending. The
    ''' test classes here use it as their request handler. /negotiate reports TryWebSockets false.
    ''' /connect answers as a server-sent-events stream and holds the request open. /start confirms
    ''' the start, and any other path gets an empty JSON object.
    ''' </summary>
    Friend Shared Sub Answer(context As HttpListenerContext, listener As HttpListener)
        Dim path = context.Request.Url.AbsolutePath
        Dim json As String
        If path.EndsWith("/negotiate") Then
            json = "{""Url"":""/signalr"",""ConnectionToken"":""t"",""ConnectionId"":""c"",""KeepAliveTimeout"":20.0,""DisconnectTimeout"":30.0,""ConnectionTimeout"":110.0," &
                   """TryWebSockets"":false,""ProtocolVersion"":""1.5"",""TransportConnectTimeout"":5.0,""LongPollDelay"":0.0}"
        ElseIf path.EndsWith("/connect") Then
            ' Chunked sending lets the event stream be flushed and kept open without a known
            ' content length.
            context.Response.ContentType = "text/event-stream"
            context.Response.SendChunked = True
            ' Three events, each ended by an empty line (two LFs): the "initialized" marker, an
            ' init message with S set to 1, and a Streaming hub call of DriverList. The call
            ' carries one car keyed "44", and the tests expect that key back as the CompetitorID.
            Dim events = Text.Encoding.UTF8.GetBytes("data: initialized" & vbLf & vbLf & "data: {""C"":""s-0"",""S"":1,""M"":[]}" & vbLf & vbLf &
                "data: {""C"":""d-1"",""M"":[{""H"":""Streaming"",""M"":""DriverList"",""A"":[{""44"":{""FirstName"":""Lewis"",""LastName"":""Hamilton"",""TeamName"":""Mercedes""}}]}]}" & vbLf & vbLf)
            context.Response.OutputStream.Write(events, 0, events.Length)
            context.Response.OutputStream.Flush()
            ' Holding this pool thread keeps the stream open for as long as the test runs. The
            ' loop ends only when the listener is stopped.
            While listener.IsListening
                Threading.Thread.Sleep(100)
            End While
            Return
        ElseIf path.EndsWith("/start") Then
            json = "{""Response"":""started""}"
        Else
            json = "{}"
        End If
        Dim bytes = Text.Encoding.UTF8.GetBytes(json)
        context.Response.ContentType = "application/json"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ' Close completes the JSON reply so the client can read the whole body.
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' Builds the live interface straight from the factory, without DataDistribution.
    ''' StartInterface must report success, and then the receiver must see a CompetitorMessage from
    ''' the DriverList event within its wait.
    ''' </summary>
    <Fact>
    Public Sub RegisteredF1ProtocolGetsTheCarsTheHubSends()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                               While listener.IsListening
                                                   Try
                                                       Dim context = listener.GetContext()
                                                       Threading.ThreadPool.QueueUserWorkItem(Sub(s) Answer(context, listener))
                                                   Catch ex As Exception
                                                       Return
                                                   End Try
                                               End While
                                           End Sub) With {.IsBackground = True}
        server.Start()

        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(F1SignalrMessageParser).Assembly)
        Dim f1 = CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.Single(Function(d) d.InterfaceType Is GetType(F1SignalrMessageParser))
        ' Messages from the feed are delivered to this receiver, which the asserts then wait on
        ' and drain.
        Dim receiver As New CollectingReceiver()
        Dim feed = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(receiver, Nothing, New List(Of SocketConnectionInformation) From {New SocketConnectionInformation($"http://127.0.0.1:{port}", -1, False)}, f1.ID, New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))
        Try
            Assert.True(feed.StartInterface())
            Assert.True(receiver.WaitFor(Function(m) m.OfType(Of CompetitorMessage).Any()))
            Assert.Equal("44", receiver.GetMessagesFromQueue().OfType(Of CompetitorMessage).Single().CompetitorID)
        Finally
            ' The listener is stopped before the feed. This releases the /connect handler's wait
            ' loop first, so StopInterface does not wait on a stream the server still holds open.
            listener.Stop()
            feed.StopInterface()
        End Try
    End Sub

    ''' <summary>
    ''' Round trip: the live parser turns a DriverList payload into messages, and its first
    ''' RawTextMessage is written to a temporary file. A fresh parser's ParseFile must then recover
    ''' the same car "44" from that text alone.
    ''' </summary>
    <Fact>
    Public Sub LiveDriverListRecordedAsRawTextIsReadBackByTheFileParser()
        Dim raw = New F1SignalrMessageParser().ProcessWebSocketData("DriverList", JObject.Parse("{""44"":{""FirstName"":""Lewis"",""LastName"":""Hamilton"",""TeamName"":""Mercedes""}}")).OfType(Of RawTextMessage).First().MessageString
        Dim recording = IO.Path.GetTempFileName()
        IO.File.WriteAllText(recording, raw)
        Try
            Assert.Equal("44", New F1SignalrMessageParser().ParseFile(recording).OfType(Of CompetitorMessage).Single().CompetitorID)
        Finally
            ' The temporary file is removed even when the assert throws.
            IO.File.Delete(recording)
        End Try
    End Sub
End Class
