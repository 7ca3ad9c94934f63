Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' Two copies of the program: the first runs the timing and scoring server, the second connects to
''' it with the "BrivoVik" protocol and asks for the history ("read history").
''' </summary>
Public Class RelayTests

    ''' <summary>
    ''' Polls the condition every 200 ms for at most 30 seconds, then returns one last evaluation,
    ''' so a condition that turns true right at the deadline still passes and the caller asserts on
    ''' the Boolean instead of catching a timeout.
    ''' </summary>
    Private Shared Function WaitFor(aCondition As Func(Of Boolean)) As Boolean
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(30)
        Do Until aCondition() OrElse DateTime.Now > lDeadline
            Thread.Sleep(200)
        Loop
        Return aCondition()
    End Function

    <Fact>
    Public Sub TheServersOwnScoreboardAndItsClientBothGetTheRace()
        ' As the program's start does.
        MessageSerialization.Initialize()
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(DataDistribution).Assembly)
        ' Binding to port 0 lets the operating system choose a free loopback port; the probe is
        ' stopped at once so the server below can listen on that same port number.
        Dim lProbe As New TcpListener(IPAddress.Loopback, 0)
        lProbe.Start()
        Dim lPort = CType(lProbe.LocalEndpoint, IPEndPoint).Port
        lProbe.Stop()
        ' The server instance gets the probed port, and the client built on the next line with the
        ' parameterless constructor connects to it through StartCommunication.
        Dim lServer As New DataDistribution(False, New List(Of CarDataItem), New Random(), False, True, lPort, New RaceProjectionSettingsContainer(), Nothing, False, False)
        Dim lClient As New DataDistribution()
        ' StartCommunication's completion callback sets this event; the Finally block waits on it
        ' before disconnecting the client.
        Dim lConnectionCompleted As New Threading.ManualResetEventSlim()
        lClient.StartScoreboardMessageProcessingThread()
        Try
            Assert.True(lServer.CommunicationServerStarted)
            lClient.StartCommunication(New List(Of SocketConnectionInformation) From {New SocketConnectionInformation("127.0.0.1", lPort, False)}, New Guid("{CAF7608F-FB53-4A77-BC91-4C4FB212FB77}"), False,
                                       New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"read history", "true"}})), AddressOf lConnectionCompleted.Set)
            ' The server takes up a client's request on its next tick: the entry is offered until the client has it.
            Dim lEntry As New List(Of BaseTimingMessage) From {
                New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
                New ClassInformationMessage("GT3", "GT3"),
                New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
                New DriverMessage("Anna", "Alpha", "1", True)}
            ' The lambda has a side effect: every poll queues lEntry on the server again, so the
            ' same entry messages can be queued several times before the client lists car "1".
            Assert.True(WaitFor(Function()
                                    lServer.TandSMessageReceiver.AddMessagesToQueue(lEntry)
                                    Return lClient.ListOfCars.ToArray().Any(Function(c) c.CarID = "1")
                                End Function))
            ' Two crossings for car "1": lap 1 in 100.0 and lap 2 in 95.0, with the fourth
            ' argument following the running sum, 100.0 and then 195.0 = 100.0 + 95.0.
            lServer.TandSMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage) From {
                New BasicTimeCrossingMessage("1", 100.0, 1, 100.0, False, True),
                New BasicTimeCrossingMessage("1", 95.0, 2, 195.0, False, True)})

            ' Both sides must reach two laps: the server's own scoreboard from its queue, and the
            ' client's copy that arrives over the socket.
            Assert.True(WaitFor(Function() lServer.ListOfCars.ToArray().Any(Function(c) c.CarID = "1" AndAlso c.NumberOfLapsCompleted = 2) AndAlso
                                           lClient.ListOfCars.ToArray().Any(Function(c) c.CarID = "1" AndAlso c.NumberOfLapsCompleted = 2)))
            ' Single also asserts that the client holds exactly one car; its best lap must be
            ' 95.0, the lower of 100.0 and 95.0, compared to three decimal places.
            Assert.Equal(95.0, lClient.ListOfCars.Single().BestLap, 3)
        Finally
            ' As Main, which lets the user disconnect only once the connection attempt has completed.
            lConnectionCompleted.Wait(20000)
            ' The client disconnects first; after that the scoreboard threads of both instances
            ' and the server's UI update timer are stopped.
            lClient.EndCommunication()
            lClient.StopScoreboardMessageProcessingThread()
            lServer.StopScoreboardMessageProcessingThread()
            lServer.StopUIUpdateTimer()
        End Try
    End Sub

End Class
