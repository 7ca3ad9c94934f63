Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

' The protocol registry is shared by the tests that fill it, as the program's start fills it once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The protocol registry as the program's start fills it from the parsers' TSMessageParserAttribute,
''' and the live connection the factory builds from it.
''' </summary>
Public Class CommunicationInterfaceFactoryTests

    ''' <summary>
    ''' ID the registry must map to the name "RMonitor" once the parsers are registered.
    ''' </summary>
    Private Shared ReadOnly RMonitorID As New Guid("{FF551402-78B8-4BC6-9E6A-7C713C8B5E4D}")

    ''' <summary>
    ''' Builds an empty option set. A new one is made each call, because the factory writes into it,
    ''' as the ConnectionUrl check shows.
    ''' </summary>
    Private Shared Function NoOptions() As CommunicationInterfaceOptions
        Return New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
    End Function

    <Fact>
    Public Sub RegisteredSocketProtocolConnectsThroughTheSocketInterfaceAndFillsTheQueue()
        ' Each test registers the parsers itself, since the registry is shared and no test may
        ' rely on another having run first.
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)
        Assert.Equal("RMonitor", CommunicationInterfaceFactory.GetProtocolNameFromID(RMonitorID))
        Assert.True(CommunicationInterfaceFactory.IsProtocolValidForLiveConnection(RMonitorID))

        ' Port 0 lets the system pick a free port, read back from LocalEndpoint, so tests never
        ' clash on a fixed port.
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lReceiver As New CollectingReceiver()
        Dim lOptions = NoOptions()
        Dim lInterface = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(lReceiver, Nothing, New List(Of SocketConnectionInformation) From {New SocketConnectionInformation("127.0.0.1", lPort, False)}, RMonitorID, lOptions)

        Assert.IsType(Of SocketCommunicationInterface)(lInterface)
        Assert.IsType(Of RMonitorProtocol)(lInterface.MessageParser)
        ' The factory copies the end point's host into the options it was given.
        Assert.Equal("127.0.0.1", lOptions.ConnectionUrl)
        ' The parser's start-up track is queued before anything is received.
        Assert.Single(lReceiver.GetMessagesFromQueue().OfType(Of AdvTrackInformationMessage))

        ' Started before AcceptTcpClient, which blocks until the interface connects; the other
        ' order would hang.
        lInterface.StartInterface()
        Try
            Using lServer = lListener.AcceptTcpClient()
                ' Two RMonitor records, each ended by CRLF: a $B session record and then a $A
                ' competitor record. The asserts expect "Race 1" and competitor "12" from them.
                Dim lData = Encoding.UTF8.GetBytes("$B,5,""Race 1""" & vbCrLf & "$A,""12"",""52474"",1,""Muster"",""Max"",""GER"",2" & vbCrLf)
                lServer.GetStream().Write(lData, 0, lData.Length)

                ' Waits for the competitor, which follows the session record in the stream, then
                ' reads one snapshot for both checks.
                Assert.True(lReceiver.WaitFor(Function(m) m.OfType(Of CompetitorMessage).Any()))
                Dim lMessages = lReceiver.GetMessagesFromQueue()
                Assert.Equal("Race 1", lMessages.OfType(Of SessionInfoMessage).Single().SessionDescription)
                Assert.Equal("12", lMessages.OfType(Of CompetitorMessage).Single().CompetitorID)
            End Using
        Finally
            ' Stopped in Finally so the connection ends even when an assertion fails.
            lInterface.StopInterface()
            lListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub OnlyAttributedConcreteParsersAreRegisteredAndAnUnknownProtocolGivesNoConnection()
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)

        ' Checks that every definition is a concrete type carrying TSMessageParserAttribute
        ' directly, as the False argument excludes an inherited one.
        Assert.All(CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values,
                   Sub(d)
                       Assert.False(d.InterfaceType.IsAbstract)
                       Assert.NotNull(Attribute.GetCustomAttribute(d.InterfaceType, GetType(TSMessageParserAttribute), False))
                   End Sub)
        ' Each definition carries one socket connection definition per end point, and at least one.
        Assert.All(CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values,
                   Sub(d) Assert.Equal(Math.Max(d.NumberOfEndPoints, 1), d.SocketConnectionDefinitions.Count))

        ' A fresh GUID matches no registered ID. The factory then gives the name "Unknown",
        ' refuses a live connection, and returns Nothing rather than throwing.
        Dim lUnknown = Guid.NewGuid()
        Assert.Equal("Unknown", CommunicationInterfaceFactory.GetProtocolNameFromID(lUnknown))
        Assert.False(CommunicationInterfaceFactory.IsProtocolValidForLiveConnection(lUnknown))
        Assert.Null(CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(New CollectingReceiver(), Nothing, New List(Of SocketConnectionInformation), lUnknown, NoOptions()))
    End Sub

    ''' <summary>
    ''' Connects aProtocolID through the factory to a listener on 127.0.0.1, sends what aData gives
    ''' for the listener's port once the connection is made, then each of aRecords as its own packet,
    ''' and waits for aCondition.
    ''' </summary>
    Private Shared Function ReceiveThroughFactory(aProtocolID As Guid, aOptions As Dictionary(Of String, String), aData As Func(Of Integer, Byte()), aCondition As Func(Of List(Of BaseTimingMessage), Boolean), ParamArray aRecords As String()) As List(Of BaseTimingMessage)
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(RMonitorProtocol).Assembly)
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        Dim lPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        Dim lReceiver As New CollectingReceiver()
        ' aData is called with the port before the interface is built, so it can write files that
        ' name that port, as the TranX test does.
        Dim lData = aData(lPort)
        Dim lInterface = CommunicationInterfaceFactory.GetCommunicationInterfaceForLiveConnection(lReceiver, Nothing, New List(Of SocketConnectionInformation) From {New SocketConnectionInformation("127.0.0.1", lPort, False)}, aProtocolID, New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(aOptions)))
        lInterface.StartInterface()
        Try
            Using lServer = lListener.AcceptTcpClient()
                lServer.GetStream().Write(lData, 0, lData.Length)
                ' Each record gets its own write, with CRLF added, and writes are spaced 100 ms
                ' apart so they tend to arrive as separate packets.
                For Each lRecord In aRecords.Select(Function(x) Encoding.UTF8.GetBytes(x & vbCrLf))
                    Threading.Thread.Sleep(100)
                    lServer.GetStream().Write(lRecord, 0, lRecord.Length)
                Next
                ' The list is taken as soon as aCondition holds, so messages arriving later are
                ' not in it.
                Assert.True(lReceiver.WaitFor(aCondition))
                Return lReceiver.GetMessagesFromQueue()
            End Using
        Finally
            lInterface.StopInterface()
            lListener.Stop()
        End Try
    End Function

    <Fact>
    Public Sub TranXPassingRecordArrivesAsItsBytesAndGivesTheCarAndItsCrossing()
        ' GetTempFileName creates an empty file; the data function fills it once the listener's
        ' port is known.
        Dim lConfig = Path.GetTempFileName()
        ' A passing record (type 1): header, transponder 1234 (field 3), stamp in microseconds
        ' (field 4), between SOR &H8E and EOR &H8F, read on the start/finish line "host:port-1".
        Dim lMessages = ReceiveThroughFactory(New Guid("{657942E7-BA79-4D94-8DF1-EF467BF52E9C}"), New Dictionary(Of String, String) From {{"TranX Config File Path", lConfig}},
            Function(aPort)
                ' The doubled braces in the interpolated string give the literal braces of the
                ' JSON.
                File.WriteAllText(lConfig, $"{{""StartFinishLines"":[""127.0.0.1:{aPort}-1""],""InPitStartFinishLines"":[""pit""]}}")
                ' BitConverter writes the transponder and the stamp in the machine's byte order.
                Return New Byte() {&H8E, 0, 0, 0, 0, 0, 0, 0, 1, 0, 3, 4}.Concat(BitConverter.GetBytes(1234UI)).Concat({CByte(4), CByte(8)}).Concat(BitConverter.GetBytes(1700000000000000UL)).Concat({CByte(&H8F)}).ToArray()
            End Function,
            Function(m) m.OfType(Of BasicTimeCrossingMessage).Any())
        ' The car is announced with its transponder number as its competitor ID.
        Assert.Equal("1234", lMessages.OfType(Of CompetitorMessage).Single().CompetitorID)
    End Sub

    <Fact>
    Public Sub TimeServiceTeamStreamPassIsDatedFromItsUnixMillisecondsAndKept()
        ' The pass comes 60 s after the session start: its ms are the Unix milliseconds of 10:01.
        Dim lPassMs = (New DateTime(2026, 12, 15, 10, 1, 0) - New DateTime(1970, 1, 1)).TotalMilliseconds
        Dim lMessages = ReceiveThroughFactory(New Guid("{CF10CA3B-522D-4CB8-835A-761A1C2908BE}"), New Dictionary(Of String, String),
            Function(aPort) Encoding.UTF8.GetBytes("<session><name>Spa</name><start>15.12.2026 10:00:00</start><loop><id>1</id><name>FL</name><func>F</func></loop></session>" &
                                                   $"<pass><nr>7</nr><ms>{lPassMs}</ms><loop>FL</loop></pass>" & vbCrLf),
            Function(m) m.OfType(Of LoopCrossingMessage).Any())
        ' With precision 3, both values are rounded to three decimals before they are compared.
        Assert.Equal(60.0, lMessages.OfType(Of HeartbeatMessage).Last().SessionTime, 3)
    End Sub

    <Fact>
    Public Sub TimeServiceMultipleSectorsLapWhoseFinishCrossingComesFirstArrivesWithoutAFurtherSplit()
        ' Two loops, finish (1) and split (2), make two sectors. Car 7 crosses the finish (DataID 7)
        ' before its lap record (DataID 6), and no further split follows.
        Dim lMessages = ReceiveThroughFactory(New Guid("{BC050506-AA8A-4F9D-84EC-0793CAE4C530}"), New Dictionary(Of String, String), Function(aPort) New Byte() {},
            Function(m) m.OfType(Of BasicTimeCrossingMessage).Any(),
            "DataID=12,LoopID=1,LoopName=""FL"",IsFinish=1,FirstLoopOfSection=0,LastLoopOfSection=1",
            "DataID=12,LoopID=2,LoopName=""I1"",IsFinish=0,FirstLoopOfSection=1,LastLoopOfSection=0",
            "DataID=5,HeatID=1,HeatName=""Race"",HeatType=""R"",Status=""green"",TimeStarted=36000000000",
            "DataID=2,EnrollmentID=70,StartNumber=""7""",
            "DataID=7,HeatID=1,EnrollmentID=70,LastLoopID=1,LastTOD=36092345000",
            "DataID=6,HeatID=1,EnrollmentID=70,LastLap=92345000,LastLapTOD=36092345000,Laps=1")
        ' Single proves the early finish crossing gives exactly one crossing. LastLap 92345000 is
        ' expected back as 92.345 s, a scale of one million per second.
        Assert.Equal(92.345, lMessages.OfType(Of BasicTimeCrossingMessage).Single().LapTime, 3)
    End Sub

End Class
