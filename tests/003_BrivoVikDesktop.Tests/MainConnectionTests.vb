Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports BrivoVik.Core
Imports BrivoVik.Desktop
Imports Xunit
Imports ConnectionSetting = BrivoVik.WinFormsControls.KeyValuePair(Of String)

''' <summary>
''' Main's live connection, with the Main the other tests of the class share.
''' </summary>
Partial Public Class MainTests

    <Fact>
    Public Sub ATslConnectionsConnectedTextStandsOnTheToolbarsStatusLabel()
        WithNewProject("Monza",
                       Sub(aFolder)
                           ' A TSL timing server on 127.0.0.1 that takes the connection.
                           Dim myListener As New TcpListener(IPAddress.Loopback, 0)
                           myListener.Start()
                           ' Starts an accept with no callback so the client's connect is taken,
                           ' while the test never reads from the socket.
                           myListener.BeginAcceptTcpClient(Nothing, Nothing)
                           ' Registers the parsers in TSLProtocol's assembly so that the lookup on
                           ' the next line finds exactly one TSL definition.
                           CommunicationInterfaceFactory.RegisterMessageParsers(GetType(TSLProtocol).Assembly)
                           Dim myTsl As Guid = CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.Single(Function(d) d.InterfaceType Is GetType(TSLProtocol)).ID
                           Dim mySettings As New List(Of ConnectionSetting) From {
                               New ConnectionSetting With {.Key = "Host", .Value = "127.0.0.1"},
                               New ConnectionSetting With {.Key = "Port", .Value = CType(myListener.LocalEndpoint, IPEndPoint).Port.ToString()}}
                           ' The status label is found by name anywhere under the first workbook;
                           ' Single fails if it is missing or found twice.
                           Dim myLabel As Label = DirectCast(myMain.ListOfWorkbooks(0).Controls.Find("lbl_SessionStatus", True).Single(), Label)
                           Try
                               ' Timing/Connect with the championship's connection settings.
                               GetType(Main).GetMethod("HandleCreateConnectionEvent", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(myMain,
                                   {mySettings, myTsl, New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))})
                               Dim myDeadline As DateTime = DateTime.Now.AddSeconds(20)
                               ' As Main, which lets the user disconnect only once the connection attempt has completed.
                               Do Until (myLabel.Text.StartsWith("Connected to") AndAlso myMain.ConnectButtonEnabled) OrElse DateTime.Now > myDeadline
                                   ' DoEvents lets the UI thread apply status updates to the label
                                   ' and the button while the test polls every 50 ms, for up to 20
                                   ' seconds.
                                   Application.DoEvents()
                                   Threading.Thread.Sleep(50)
                               Loop
                               Assert.Equal("Connected to  with TSL Timing protocol", myLabel.Text)
                               ' The label lies inside the toolbar, where its text shows.
                               Assert.InRange(myLabel.Bottom, 1, myLabel.Parent.Height)
                           Finally
                               ' Disconnects and stops the listener whether or not the connection
                               ' succeeded, so the shared Main is left unconnected for the other
                               ' tests.
                               myMain.DisconnectFromNetwork()
                               myListener.Stop()
                           End Try
                       End Sub)
    End Sub

End Class
