Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports Xunit

''' <summary>
''' An F1 SignalR connection as Timing/Connect starts it (DataDistribution.StartCommunication) to
''' the SignalR server of F1SignalrFeedTests on 127.0.0.1.
''' </summary>
Public Class F1SignalrConnectionTests

    ''' <summary>
    ''' Starts the connection through DataDistribution, as the program does, against the local
    ''' SignalR server. It then polls IsNetworkConnected every 50 ms for up to 20 seconds, so a
    ''' connection that never counts as live fails the assert rather than hanging.
    ''' </summary>
    <Fact>
    Public Sub AStartedSignalrHubCountsAsConnected()
        ' Binding to port 0 makes the OS pick a free port. The probe is stopped at once so that
        ' the HttpListener below can claim that same port.
        Dim lProbe As New TcpListener(IPAddress.Loopback, 0)
        lProbe.Start()
        Dim lPort = CType(lProbe.LocalEndpoint, IPEndPoint).Port
        lProbe.Stop()
        Dim lListener As New HttpListener()
        lListener.Prefixes.Add($"http://127.0.0.1:{lPort}/")
        lListener.Start()
        ' Each request is handed to the thread pool because Answer blocks on /connect until the
        ' listener stops. Handling it inline would keep /start from ever being accepted.
        ' GetContext throws once the listener is stopped, and the catch then ends the thread.
        Dim lServer As New Thread(Sub()
                                      While lListener.IsListening
                                          Try
                                              Dim lContext = lListener.GetContext()
                                              ThreadPool.QueueUserWorkItem(Sub(s) F1SignalrFeedTests.Answer(lContext, lListener))
                                          Catch ex As Exception
                                              Return
                                          End Try
                                      End While
                                  End Sub) With {.IsBackground = True}
        lServer.Start()
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(F1SignalrMessageParser).Assembly)
        ' Single throws unless exactly one registered definition has F1SignalrMessageParser as its
        ' interface type. The test therefore depends on the registration above having run.
        Dim lF1 = CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.Single(Function(d) d.InterfaceType Is GetType(F1SignalrMessageParser))
        Dim lDataDistribution As New DataDistribution()
        Dim lConnectionCompleted As New ManualResetEventSlim()
        Try
            ' The passed-in Set signals lConnectionCompleted when the connection attempt finishes,
            ' which the Finally block waits on.
            lDataDistribution.StartCommunication(New List(Of SocketConnectionInformation) From {New SocketConnectionInformation($"http://127.0.0.1:{lPort}", -1, False)}, lF1.ID, False,
                                                 New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))), AddressOf lConnectionCompleted.Set)
            Dim lDeadline = DateTime.Now.AddSeconds(20)
            Do Until lDataDistribution.IsNetworkConnected OrElse DateTime.Now > lDeadline
                Thread.Sleep(50)
            Loop
            ' The hub started: its clock runs between messages as any connected feed's does.
            Assert.True(lDataDistribution.IsNetworkConnected)
        Finally
            ' As Main, which lets the user disconnect only once the connection attempt has completed.
            lConnectionCompleted.Wait(20000)
            lDataDistribution.EndCommunication()
            ' Stopping the listener ends both the accept loop and the /connect handler, which
            ' sleeps while IsListening is true.
            lListener.Stop()
        End Try
    End Sub
End Class
