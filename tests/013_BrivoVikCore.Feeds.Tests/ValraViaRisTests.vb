Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Google.Protobuf
Imports IndyCarSchema.EnumTypes
Imports IndyCarSchema.Types
Imports VALRAVIA.RIS.Protocol.v1
Imports Xunit

''' <summary>
''' The ValraVia RIS feed as the program connects it: the interface starts its timing SDK, which logs
''' in to the server through part 008's connection.
''' </summary>
Public Class ValraViaRisTests

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked for, so the loop reads until aCount bytes have
    ''' arrived. A 0 return means the peer closed early and is thrown as EndOfStreamException.
    ''' </summary>
    Private Shared Function ReadBytes(aStream As Stream, aCount As Integer) As Byte()
        Dim lBuffer(aCount - 1) As Byte
        Dim lRead As Integer = 0
        While lRead < aCount
            Dim n = aStream.Read(lBuffer, lRead, aCount - lRead)
            If n = 0 Then Throw New EndOfStreamException()
            lRead += n
        End While
        Return lBuffer
    End Function

    ''' <summary>
    ''' The four bytes are read as a big-endian integer: {0, 0, 1, 2} gives (1 &lt;&lt; 8) Or 2 =
    ''' 258.
    ''' </summary>
    Private Shared Function Int32At(aBytes As Byte(), anOffset As Integer) As Integer
        Return (CInt(aBytes(anOffset)) << 24) Or (CInt(aBytes(anOffset + 1)) << 16) Or (CInt(aBytes(anOffset + 2)) << 8) Or aBytes(anOffset + 3)
    End Function

    ''' <summary>
    ''' This is the inverse of Int32At, most significant byte first: 258 gives {0, 0, 1, 2}.
    ''' </summary>
    Private Shared Function Int32Bytes(aValue As Integer) As Byte()
        Return {CByte((aValue >> 24) And 255), CByte((aValue >> 16) And 255), CByte((aValue >> 8) And 255), CByte(aValue And 255)}
    End Function

    <Fact>
    Public Sub ALoginTheServerAcceptsReportsTheTimingConnectionAsConnected()
        ' Port 0 lets the OS choose the port, which the interface is given through LocalEndpoint
        ' below.
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        ' A RIS server speaking part 008's frames (length, type name, protobuf): it answers the login
        ' request and keeps the line open.
        Dim lServing = Task.Run(Sub()
                                    Using lClient = lListener.AcceptTcpClient()
                                        Dim lStream = lClient.GetStream()
                                        ' The first 4 bytes give the length of the rest of the
                                        ' frame, and that many bytes are then read as the body.
                                        Dim lBody = ReadBytes(lStream, Int32At(ReadBytes(lStream, 4), 0))
                                        ' The body opens with a 4-byte type-name length and then
                                        ' the name, and both are skipped to reach the protobuf. A
                                        ' name length of 20, for example, skips 24 bytes.
                                        Dim lRequest = RisRequest.Parser.ParseFrom(lBody.Skip(4 + Int32At(lBody, 0)).ToArray())
                                        ' The reply's type name is CommandResponse's full .NET
                                        ' name, encoded as UTF-8.
                                        Dim lType = Encoding.UTF8.GetBytes(GetType(CommandResponse).FullName)
                                        ' The reply echoes the request's ConversationId, which is
                                        ' the only link between the reply and the login request.
                                        Dim lPayload = New CommandResponse With {.ConversationId = lRequest.ConversationId}.ToByteArray()
                                        ' The length prefix counts the type-length field, the name
                                        ' and the payload, but not itself. A 30-byte name and a
                                        ' 2-byte payload, for example, give 36.
                                        Dim lFrame = Int32Bytes(4 + lType.Length + lPayload.Length).Concat(Int32Bytes(lType.Length)).Concat(lType).Concat(lPayload).ToArray()
                                        lStream.Write(lFrame, 0, lFrame.Length)
                                        ' The server reads until the client closes (ReadByte
                                        ' returns -1), which keeps the connection open while the
                                        ' test polls the status.
                                        While lStream.ReadByte() >= 0
                                        End While
                                    End Using
                                End Sub)
        Dim lOptions As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"Username", "user"}, {"Password", "secret"}}))
        ' Host and port go together in the first argument of SocketConnectionInformation.
        Dim lInterface As New ValraViaRISInterface(New CollectingReceiver(), New IndyCarRISMessageParser(lOptions),
                                                   New SocketConnectionInformation("127.0.0.1:" & CType(lListener.LocalEndpoint, IPEndPoint).Port, 0, False), lOptions)

        lInterface.StartInterface()
        Dim lEnd = DateTime.UtcNow.AddSeconds(10)
        ' The loop polls every 20 ms for up to 10 s; Single requires the interface to report
        ' exactly one connection status.
        While DateTime.UtcNow < lEnd AndAlso lInterface.ConnectionStatus.Single().ConnectionStatus <> eCommunicationInterfaceStatus.Connected
            Thread.Sleep(20)
        End While
        ' The status is captured before StopInterface, so stopping cannot change what is asserted.
        Dim lStatus = lInterface.ConnectionStatus.Single().ConnectionStatus
        lInterface.StopInterface()
        ' The server task is never awaited; stopping the interface closes the connection, and that
        ' ends the server's read loop.
        lListener.Stop()

        Assert.Equal(eCommunicationInterfaceStatus.Connected, lStatus)
    End Sub

    <Fact>
    Public Sub APitLapCounterCrossingAfterATrackSectorInPracticeGivesOneLapTime()
        Dim lOptions As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
        ' The wrapper is driven directly, with no network, so each call's returned messages can be
        ' inspected.
        Dim lWrapper As New TimingRisSdkWrapper(New IndyCarRISMessageParser(lOptions), lOptions)
        ' Loop 1 is an on-track sector, and loop 2 is the pit-lane line that also counts laps.
        Dim lLoops As New List(Of [Loop]) From {New [Loop] With {.Id = 1, .Name = "S1"}, New [Loop] With {.Id = 2, .Name = "SFP", .IsInPit = True, .IsLapCounter = True}}
        ' Run 5 is registered with its loops, so later crossings carrying RunId 5 and LoopId 1 or
        ' 2 can be resolved.
        lWrapper.HandleFullSessionInformation(New FullSessionInformation(New Run With {.Id = 5, .Name = "P1", .RunType = RunType.Practice}, New TrackSolution With {.Name = "T"}, New [Event] With {.Name = "E"},
                                                                         New List(Of Competitor), New List(Of Driver), New List(Of Entrant), New List(Of Team), New Track(), New List(Of Section), lLoops), DateTime.Now)
        ' An on-track sector, then the pit lane's lap counter 90 s later, with no lap queued.
        lWrapper.ProcessLineCrossing(New LineCrossing With {.RunId = 5, .CarNo = "7", .LoopId = 1, .LineCrossingTimeTicks = TimeSpan.FromSeconds(36000).Ticks, .ElapsedTime = TimeSpan.FromSeconds(100), .Telemetry = New CarTelemetry()}, False, 3)
        ' Both the time of day (36090 − 36000) and the elapsed time (190 − 100) advance 90 s,
        ' which is the expected lap time.
        Dim lMessages = lWrapper.ProcessLineCrossing(New LineCrossing With {.RunId = 5, .CarNo = "7", .LoopId = 2, .LineCrossingTimeTicks = TimeSpan.FromSeconds(36090).Ticks, .ElapsedTime = TimeSpan.FromSeconds(190), .IsInPit = True, .Telemetry = New CarTelemetry()}, False, 3)

        ' Single also checks that the pit lap-counter crossing gives exactly one lap crossing.
        Assert.Equal(90.0, lMessages.OfType(Of BasicTimeCrossingMessage).Single().LapTime)
    End Sub

    <Fact>
    Public Sub AResultsUpdateInARaceGivesPushToPassAtTheWholeRaceTime()
        Dim lOptions As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
        Dim lWrapper As New TimingRisSdkWrapper(New IndyCarRISMessageParser(lOptions), lOptions)
        lWrapper.HandleFullSessionInformation(New FullSessionInformation(New Run With {.Id = 5, .Name = "R", .RunType = RunType.Race}, New TrackSolution With {.Name = "T"}, New [Event] With {.Name = "E"},
                                                                         New List(Of Competitor), New List(Of Driver), New List(Of Entrant), New List(Of Team), New Track(), New List(Of Section), New List(Of [Loop])), DateTime.Now)
        ' 5 minutes 30 seconds into the race.
        Dim lMessages = lWrapper.ProcessResults(New Results With {.RunId = 5, .CarNo = "7", .TotalTime = TimeSpan.FromSeconds(330).Ticks, .Points = New Points(), .Telemetry = New CarTelemetry With {.OvertakeRemaining = 100}})

        ' TotalTime is 330 s expressed in ticks, and the push-to-pass time must come out as the
        ' same 330 s.
        Assert.Equal(330.0, lMessages.OfType(Of PushToPassMessage).Single().TimeInSession)
    End Sub

    <Fact>
    Public Sub ARunHeartbeatGivesFlagTotalsLongerThanThreeAndAHalfMinutes()
        Dim lOptions As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
        Dim lWrapper As New TimingRisSdkWrapper(New IndyCarRISMessageParser(lOptions), lOptions)
        Dim lRun As New Run With {.Id = 5, .Name = "R", .RunType = RunType.Race}
        lWrapper.HandleFullSessionInformation(New FullSessionInformation(lRun, New TrackSolution With {.Name = "T"}, New [Event] With {.Name = "E"},
                                                                         New List(Of Competitor), New List(Of Driver), New List(Of Entrant), New List(Of Team), New Track(), New List(Of Section), New List(Of [Loop])), DateTime.Now)
        ' A heartbeat at 36000 s time of day is handled before the run is processed.
        lWrapper.ProcessHeartBeat(New HeartBeat With {.TimeOfDay = TimeSpan.FromSeconds(36000).Ticks})
        ' The same Run object given to the wrapper is changed here. Green and yellow are 600 s and
        ' 300 s, and the test expects the Long.MaxValue red to come out as 0.
        lRun.FlagTotalTime = New FlagTotalTime With {.Green = TimeSpan.FromSeconds(600).Ticks, .Yellow = TimeSpan.FromSeconds(300).Ticks, .Red = Long.MaxValue}
        lRun.TimeToGo = Long.MaxValue

        ' ProcessRun must give exactly one HeartbeatMessage for the run.
        Dim lHeartbeat = lWrapper.ProcessRun(lRun, False, DateTime.Now, 3).OfType(Of HeartbeatMessage).Single()

        Assert.Equal({600.0, 300.0, 0.0}, {lHeartbeat.GreenTime, lHeartbeat.YellowTime, lHeartbeat.RedTime})
    End Sub

    <Fact>
    Public Sub ARunWithLapSectionsAfterAOneSectorRunGivesNoSectorOneCrossing()
        Dim lOptions As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
        Dim lWrapper As New TimingRisSdkWrapper(New IndyCarRISMessageParser(lOptions), lOptions)
        ' One loop, SF, counts laps.
        Dim lLoops As New List(Of [Loop]) From {New [Loop] With {.Id = 1, .Name = "SF", .IsLapCounter = True}}
        ' Section S1 is a lap section that starts and ends at loop 1.
        Dim lSections As New List(Of Section) From {New Section With {.Name = "S1", .LapSection = True, .EntryLoopId = 1, .ExitLoopId = 1}}
        ' Run 4 is set up first with no sections, then run 5 with the lap section, both over the
        ' same loops.
        For Each lRun In {New Run With {.Id = 4, .Name = "R1", .RunType = RunType.Race}, New Run With {.Id = 5, .Name = "R2", .RunType = RunType.Race}}
            lWrapper.HandleFullSessionInformation(New FullSessionInformation(lRun, New TrackSolution With {.Name = "T"}, New [Event] With {.Name = "E"}, New List(Of Competitor), New List(Of Driver), New List(Of Entrant), New List(Of Team),
                                                                             New Track(), If(lRun.Id = 4, New List(Of Section), lSections), lLoops), DateTime.Now)
        Next
        lWrapper.ProcessLineCrossing(New LineCrossing With {.RunId = 5, .CarNo = "7", .LoopId = 1, .LineCrossingTimeTicks = TimeSpan.FromSeconds(36000).Ticks, .ElapsedTime = TimeSpan.FromSeconds(100), .Telemetry = New CarTelemetry()}, False, 3)
        ' Lap 1 is queued between the two crossings, with its entry time equal to the first
        ' crossing's time.
        lWrapper.ProcessLap(New Lap With {.RunId = 5, .CarNo = "7", .LapCount = 1, .LapTime = 90000000, .EntryTime = TimeSpan.FromSeconds(36000).Ticks, .ElapsedTime = TimeSpan.FromSeconds(190)}, 3)
        Dim lMessages = lWrapper.ProcessLineCrossing(New LineCrossing With {.RunId = 5, .CarNo = "7", .LoopId = 1, .LineCrossingTimeTicks = TimeSpan.FromSeconds(36090).Ticks, .ElapsedTime = TimeSpan.FromSeconds(190), .Telemetry = New CarTelemetry()}, False, 3)

        ' The second crossing at loop 1 must give only the SF timeline and no S1 sector crossing.
        Assert.Equal({"SF"}, lMessages.OfType(Of AdvSectorTimeLineCrossing).Select(Function(m) m.TimelineNumber))
    End Sub

End Class
