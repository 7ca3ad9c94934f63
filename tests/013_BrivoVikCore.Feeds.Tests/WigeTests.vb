Imports System.Collections.ObjectModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The Wige feed: &lt;SESSION&gt; and &lt;TIME&gt; records as the timing server sends them.
''' </summary>
Public Class WigeTests

    <Fact>
    Public Sub AFiveSectorsRecordWithoutSpeedGivesALap()
        ' Empty options: no custom sectors are defined, so the parser only sees the two records
        ' below.
        Dim lParser As ISocketTSMessageParser = New WigeNurburgring24Hours5Sectors(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))

        ' The SESSION record comes before the TIME record in the same chunk; the ITZ record
        ' carries a LAPTIME but no speed field.
        Dim lMessages = lParser.ProcessSocketStream("<SESSION><EVENT>Nordschleife</EVENT><SERIE>24h</SERIE><STARTTIME>14.12.2026 14:00:00</STARTTIME><TYPE>RACE</TYPE><SESSIONNAME>Race</SESSIONNAME></SESSION>" &
                                                    "<TIME><COUNT>1</COUNT><TYPE>ITZ</TYPE><STNR>7</STNR><LAP>1</LAP><LAPTIME>8:30.500</LAPTIME><INTTIME>2:10.100</INTTIME><DAYTIME>14:08:30.500</DAYTIME></TIME>", "test")

        ' The lap time 8:30.500 is 8 × 60 + 30.5 = 510.5 s, compared to three decimal places.
        Assert.Equal(510.5, lMessages.OfType(Of BasicTimeCrossingMessage).Single().LapTime, 3)
    End Sub

    <Fact>
    Public Sub ARecordSplitAcrossTwoChunksGivesItsLapWhenComplete()
        Dim lParser As ISocketTSMessageParser = New WigeNurburgring24Hours5Sectors(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String))))

        ' This chunk stops inside the TIME record, right after LAP, so the record is not complete
        ' yet.
        Dim lFirst = lParser.ProcessSocketStream("<SESSION><EVENT>Nordschleife</EVENT><SERIE>24h</SERIE><STARTTIME>14.12.2026 14:00:00</STARTTIME><TYPE>RACE</TYPE><SESSIONNAME>Race</SESSIONNAME></SESSION>" &
                                                 "<TIME><COUNT>1</COUNT><TYPE>ITZ</TYPE><STNR>7</STNR><LAP>1</LAP>", "test")
        ' The same parser instance gets the rest of the record, so the text from the first call
        ' must be kept between calls.
        Dim lSecond = lParser.ProcessSocketStream("<LAPTIME>8:30.500</LAPTIME><INTTIME>2:10.100</INTTIME><DAYTIME>14:08:30.500</DAYTIME></TIME>", "test")

        ' The half record gives no crossing on its own.
        Assert.Empty(lFirst.OfType(Of BasicTimeCrossingMessage))
        Assert.Equal(510.5, lSecond.OfType(Of BasicTimeCrossingMessage).Single().LapTime, 3)
    End Sub

    <Fact>
    Public Sub ASplitCrossingEndsACustomSectorFromTheStartFinishLine()
        ' Custom sector "Mid" runs from the start/finish line (5) to the third split (3).
        Dim lParser As ISocketTSMessageParser = New WigeNurburgring24Hours5Sectors(New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"Mid", "5;3"}})))

        ' This lap record puts car 7 on the start/finish line at 14:08:30.500, which starts the
        ' "Mid" sector.
        lParser.ProcessSocketStream("<SESSION><EVENT>Nordschleife</EVENT><SERIE>24h</SERIE><STARTTIME>14.12.2026 14:00:00</STARTTIME><TYPE>RACE</TYPE><SESSIONNAME>Race</SESSIONNAME></SESSION>" &
                                    "<TIME><COUNT>1</COUNT><TYPE>ITZ</TYPE><STNR>7</STNR><LAP>1</LAP><LAPTIME>8:30.500</LAPTIME><INTTIME>2:10.100</INTTIME><DAYTIME>14:08:30.500</DAYTIME></TIME>", "test")
        ' The IT3 record is the crossing of the third split; it has no LAPTIME, only a time of
        ' day.
        Dim lMessages = lParser.ProcessSocketStream("<TIME><COUNT>2</COUNT><TYPE>IT3</TYPE><STNR>7</STNR><LAP>2</LAP><INTTIME>1:00.000</INTTIME><DAYTIME>14:12:00.000</DAYTIME></TIME>", "test")

        ' 14:12:00.000 less 14:08:30.500 is 3:29.5, that is 209.5 s for "Mid".
        Assert.Equal(209.5, lMessages.OfType(Of AdvSectorTimeLineCrossing).Single(Function(x) x.TimelineNumber = "Mid").SectorTime, 3)
    End Sub

End Class
