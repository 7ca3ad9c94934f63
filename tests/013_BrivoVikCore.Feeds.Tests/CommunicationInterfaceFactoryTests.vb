Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The protocol registry as the program's start fills it from the parsers' TSMessageParserAttribute,
''' and the live connection the factory builds from it.
''' </summary>
Public Class CommunicationInterfaceFactoryTests

    Private Shared ReadOnly RMonitorID As New Guid("{FF551402-78B8-4BC6-9E6A-7C713C8B5E4D}")

    Private Shared Function NoOptions() As CommunicationInterfaceOptions
        Return New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
    End Function

    <Fact>
    Public Sub RegisteredSocketProtocolConnectsThroughTheSocketInterfaceAndFillsTheQueue()
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)
        Assert.Equal("RMonitor", CommunicationInterfaceFactory.GetProtocolNameFromID(RMonitorID))
        Assert.True(CommunicationInterfaceFactory.IsProtocolValidForLiveConnection(RMonitorID))

        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lReceiver As New CollectingReceiver()
        Dim lOptions = NoOptions()
        Dim lInterface = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(lReceiver, Nothing, New List(Of SocketConnectionInformation) From {New SocketConnectionInformation("127.0.0.1", lPort, False)}, RMonitorID, lOptions)

        Assert.IsType(Of SocketCommunicationInterface)(lInterface)
        Assert.IsType(Of RMonitorProtocol)(lInterface.MessageParser)
        Assert.Equal("127.0.0.1", lOptions.ConnectionUrl)
        ' The parser's start-up track is queued before anything is received.
        Assert.Single(lReceiver.GetMessagesFromQueue().OfType(Of AdvTrackInformationMessage))

        lInterface.StartInterface()
        Try
            Using lServer = lListener.AcceptTcpClient()
                Dim lData = Encoding.UTF8.GetBytes("$B,5,""Race 1""" & vbCrLf & "$A,""12"",""52474"",1,""Muster"",""Max"",""GER"",2" & vbCrLf)
                lServer.GetStream().Write(lData, 0, lData.Length)

                Assert.True(lReceiver.WaitFor(Function(m) m.OfType(Of CompetitorMessage).Any()))
                Dim lMessages = lReceiver.GetMessagesFromQueue()
                Assert.Equal("Race 1", lMessages.OfType(Of SessionInfoMessage).Single().SessionDescription)
                Assert.Equal("12", lMessages.OfType(Of CompetitorMessage).Single().CompetitorID)
            End Using
        Finally
            lInterface.StopInterface()
            lListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub OnlyAttributedConcreteParsersAreRegisteredAndAnUnknownProtocolGivesNoConnection()
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)

        Assert.All(CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values,
                   Sub(d)
                       Assert.False(d.InterfaceType.IsAbstract)
                       Assert.NotNull(Attribute.GetCustomAttribute(d.InterfaceType, GetType(TSMessageParserAttribute), False))
                   End Sub)
        ' Each definition carries one socket connection definition per end point, and at least one.
        Assert.All(CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values,
                   Sub(d) Assert.Equal(Math.Max(d.NumberOfEndPoints, 1), d.SocketConnectionDefinitions.Count))

        Dim lUnknown = Guid.NewGuid()
        Assert.Equal("Unknown", CommunicationInterfaceFactory.GetProtocolNameFromID(lUnknown))
        Assert.False(CommunicationInterfaceFactory.IsProtocolValidForLiveConnection(lUnknown))
        Assert.Null(CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(New CollectingReceiver(), Nothing, New List(Of SocketConnectionInformation), lUnknown, NoOptions()))
    End Sub

End Class
