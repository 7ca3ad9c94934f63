Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The Perugia API feed as Timing/Connect makes it: the factory's HTTP interface polls a small
''' server on 127.0.0.1 that answers the login, the session list and the crossings page.
''' </summary>
Public Class PerugiaHttpFeedTests

    ''' <summary>
    ''' The page has one entrant, car 7 of class GT3, listing a single driver with id 1, and one
    ''' crossing by driver 1 at point 0. The second test rewrites only that crossing's pilotaId.
    ''' </summary>
    Private Const CrossingsPage As String = "{""result"":{""manifestazione"":{""descrizione"":""Mugello"",""puntiManifestazione"":[]},""gara"":{""descrizione"":""GT""}," &
        """sessione"":{""descrizione"":""Race 1"",""orario"":""2026-12-15T10:00:00""},""transiti"":[{""iscritto"":{""numero"":""7"",""classe"":""GT3"",""team"":""Team A"",""mezzo"":""Ferrari""," &
        """piloti"":[{""pilotaId"":1,""nominativo"":""Rossi""}]},""transiti"":[{""orario"":""2026-12-15T10:01:00"",""pilotaId"":1,""puntoId"":0}]}]}}"

    ''' <summary>
    ''' The optional parameter lets a test serve a modified crossings page while the default stays
    ''' the constant above.
    ''' </summary>
    Private Shared Sub Serve(listener As HttpListener, Optional aCrossingsPage As String = CrossingsPage)
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim path = context.Request.Url.AbsolutePath
            ' Login paths get a successful result with a token, and session-list paths get an
            ' empty list. Every other path gets the crossings page, so the order of these prefix
            ' tests decides which answer a path gets.
            Dim json = If(path.StartsWith("/api/user/"), "{""Result"":{""IsSuccess"":true,""Token"":""t""}}",
                       If(path.StartsWith("/api/sessione/"), "{""result"":{""sessioniGara"":[]}}", aCrossingsPage))
            Dim bytes = Text.Encoding.UTF8.GetBytes(json)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>Starts the server on a free port of 127.0.0.1 with aCrossingsPage and the feed on it.</summary>
    Private Shared Function StartFeed(aCrossingsPage As String, receiver As CollectingReceiver, ByRef listener As HttpListener) As BrivoVik.Core.Definitions.Communication.ICommunicationInterface
        ' Port 0 lets the OS choose a free loopback port, which is released at once so the
        ' HttpListener can take it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim aListener As New HttpListener()
        aListener.Prefixes.Add($"http://127.0.0.1:{port}/")
        aListener.Start()
        ' The listener is handed out through the ByRef parameter so the caller's Finally can stop
        ' it and end the server thread, while the function returns the feed.
        listener = aListener
        ' The lambda captures the local aListener instead of the ByRef parameter, because Visual
        ' Basic does not allow a ByRef parameter to be used inside a lambda.
        Dim server As New Threading.Thread(Sub() Serve(aListener, aCrossingsPage)) With {.IsBackground = True}
        server.Start()

        ' The parsers in the assembly holding PerugiaAPIMessageProcessor are registered first so
        ' that the factory call below can find one for the given Guid.
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(PerugiaAPIMessageProcessor).Assembly)
        Dim options As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"EventId", "E1"}, {"ChampionshipId", "C1"}, {"SessionId", "S1"}}))
        ' The factory chooses the interface and parser itself, so the test exercises the same
        ' wiring the application uses, with the URL pointing at the local server.
        Dim feed = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(receiver, Nothing, New List(Of SocketConnectionInformation) From {New SocketConnectionInformation($"http://127.0.0.1:{port}", 1, False)}, New Guid("{A247EBD8-6513-4EDA-815B-7258E0FE1552}"), options)
        feed.StartInterface()
        Return feed
    End Function

    <Fact>
    Public Sub ACarOfAClassComesAfterItsClass()
        Dim receiver As New CollectingReceiver()
        Dim listener As HttpListener = Nothing
        Dim feed = StartFeed(CrossingsPage, receiver, listener)
        Try
            Assert.True(receiver.WaitFor(Function(m) m.OfType(Of BasicTimeCrossingMessage).Any()))
            Dim messages = receiver.GetMessagesFromQueue()
            ' FindIndex gives -1 when no GT3 ClassInformationMessage was collected.
            Dim classIndex = messages.FindIndex(Function(m) TypeOf m Is ClassInformationMessage AndAlso DirectCast(m, ClassInformationMessage).ClassID = "GT3")
            ' The class must sit at an index from 0 up to one less than the first
            ' CompetitorMessage. For example, a class at 2 and a competitor at 5 give the range 0
            ' to 4. If there is no competitor, the upper bound is -2 and the assertion fails.
            Assert.InRange(classIndex, 0, messages.FindIndex(Function(m) TypeOf m Is CompetitorMessage) - 1)
        Finally
            feed.StopInterface()
            ' Stopping the listener makes GetContext throw inside Serve, which ends the server
            ' thread.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ACrossingByADriverNotListedForTheCarStillGivesItsLap()
        Dim receiver As New CollectingReceiver()
        Dim listener As HttpListener = Nothing
        ' The match includes "puntoId", so only the crossing's pilotaId changes to 2 while the
        ' car's driver list still holds only driver 1.
        Dim feed = StartFeed(CrossingsPage.Replace("""pilotaId"":1,""puntoId""", """pilotaId"":2,""puntoId"""), receiver, listener)
        Try
            ' Passing only requires that an unknown driver does not stop the crossing from
            ' becoming a BasicTimeCrossingMessage.
            Assert.True(receiver.WaitFor(Function(m) m.OfType(Of BasicTimeCrossingMessage).Any()))
        Finally
            feed.StopInterface()
            listener.Stop()
        End Try
    End Sub
End Class
