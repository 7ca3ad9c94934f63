Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Collections.ObjectModel
Imports Xunit

''' <summary>
''' The Al Kamel premium (V2) feed: "JSON:::" lines whose timing.session object carries the track.
''' </summary>
Public Class AlKamelPremiumTests

    <Fact>
    Public Sub TrackFrameGivesNumberedSectorsNamedSectionsAndTheFeedLoops()
        Dim lParser As New AlKamelPremiumProtocol()
        Dim lJson = "{""timing"":{""session"":{""track"":{""info"":{""shortName"":""Spa"",""numberOfSectors"":3," &
                    """timingLoops"":{""a"":{""index"":0,""name"":""SF""},""b"":{""index"":1,""name"":""I1""}}," &
                    """sections"":{""x"":{""name"":""PitLane""}}}}}}}"

        Dim lMessages = lParser.ProcessSocketStream("JSON:::" & lJson & vbCrLf, "test")

        ' The raw line comes first so that a replay keeps it.
        Assert.IsType(Of RawTextMessage)(lMessages.First())
        Dim lTrack = lMessages.OfType(Of AdvTrackInformationMessage).Single()
        Assert.StartsWith("Spa", lTrack.TrackName)
        Assert.Equal(New String() {"S1 3>1", "S2 1>2", "S3 2>3"}, lTrack.OrderedListOfOnTrackSectors.Select(Function(s) $"{s.SectorName} {s.StartTimeLine}>{s.EndTimeLine}").ToArray())
        ' A section is its own start and end line, blocked as best on both in- and out-laps.
        Dim lSection = lTrack.ListOfNonTrackSectors.Single()
        Assert.Equal("PitLane PitLane>PitLane", $"{lSection.SectorName} {lSection.StartTimeLine}>{lSection.EndTimeLine}")
        Assert.True(lSection.BlockBestOnInLap AndAlso lSection.BlockBestOnOutLap)
        ' Feed loops keep their index; the speed trap and pit loops follow in that order.
        Assert.Equal(New String() {"SF 0 Other", "I1 1 Other", "Speed1 2 SpeedTrap", "PitIn 3 PitIn", "PitOut 4 PitOut"},
                     lTrack.OnTrackLoops.Select(Function(l) $"{l.Name} {l.LoopIndex} {l.LoopType}").ToArray())
    End Sub

    <Fact>
    Public Sub LinesWithoutAMessageNameOrWithBrokenJsonGiveOnlyTheirRawText()
        Dim lParser As New AlKamelPremiumProtocol()

        Dim lMessages = lParser.ProcessSocketStream("no name here" & vbCrLf & "JSON:::{broken" & vbCrLf, "test")

        Assert.Equal(2, lMessages.Length)
        Assert.All(lMessages, Sub(m) Assert.IsType(Of RawTextMessage)(m))
    End Sub

    <Fact>
    Public Sub ALiveEventHeldWhileHistoryIsReadIsGivenOutOnceAcrossAnalysisFrames()
        Dim lParser As New AlKamelPremiumProtocol(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(
                                                  New Dictionary(Of String, String) From {{"read history", "true"}})))
        Dim lAnalysis = "JSON:::{""timing"":{""analysis"":{}}}" & vbCrLf

        lParser.ProcessSocketStream("JSON:::{""timing"":{""liveEvents"":{""flag"":{""dayTime"":36600000,""type"":""RED""}}}}" & vbCrLf, "test")
        Dim lMessages = lParser.ProcessSocketStream(lAnalysis, "test").Concat(lParser.ProcessSocketStream(lAnalysis, "test"))

        Assert.Single(lMessages.OfType(Of HeartbeatMessage))
    End Sub

    <Fact>
    Public Sub SecondFeedPassingsAfterAShortRecordAreStillRead()
        Dim lManager As New AlKamelPremiumDoubleFeedManager()

        Dim lMessages = lManager.ProcessMessage("$PASSING;1#$PASSING;1700000000123;x;SF;7#", 1699999000)

        Dim lCrossing = lMessages.OfType(Of LoopCrossingMessage).Single()
        Assert.Equal("7 SF 1000.123", $"{lCrossing.CompetitorNumber} {lCrossing.LoopNumber} {lCrossing.CrossingSessionTime:0.000}")
    End Sub

    <Fact>
    Public Sub ASectorStartingAtASpeedTrapEndDoesNotReuseAMissedCrossing()
        Dim lManager As New AlKamelPremiumDoubleFeedManager()
        lManager.Initialize(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(
                            New Dictionary(Of String, String) From {{"Trap", "A;B;100"}, {"BC", "B;C"}})), 0)

        ' Lap one passes A, B and C; lap two misses B, so no BC time can be made from it.
        lManager.ProcessMessage("$PASSING;1000;x;A;7#$PASSING;3000;x;B;7#$PASSING;10000;x;C;7#", 0)
        Dim lLapTwo = lManager.ProcessMessage("$PASSING;100000;x;A;7#$PASSING;120000;x;C;7#", 0)

        Assert.Empty(lLapTwo.OfType(Of AdvSectorTimeLineCrossing))
    End Sub

End Class
