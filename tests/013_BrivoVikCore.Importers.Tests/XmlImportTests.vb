Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' Shares the DataImportFactory collection with PdfImportTests, so the two classes do not run at
''' the same time.
''' </summary>
<Collection("DataImportFactory")>
Public Class XmlImportTests

    <Fact>
    Public Sub MotoGpXmlGivesRidersAndLapsInTheOrderTheyCrossed()
        ' Builds one lap element: the time is in 1/10000 s and each of the four sectors gets a
        ' quarter of it by integer division, e.g. 1000000 gives 250000 per sector.
        Dim lap = Function(num As Integer, time As Integer, dayTime As String, pit As String) _
            $"<lap num=""{num}"" time=""{time}"" time_1=""{time \ 4}"" time_2=""{time \ 4}"" time_3=""{time \ 4}"" time_4=""{time \ 4}"" speed=""301500"" day_time=""{dayTime}"" pit=""{pit}"" />"
        ' Import is shared with the CSV tests and takes the importer's GUID, a file name and the
        ' file's lines.
        Dim result = CsvImportTests.Import(New Guid("1E81A905-61AF-4EB9-8727-332E05F510DC"), "Race.xml", {
            "<XML_DOCUMENT><header><event event_name=""Test GP"" /><session session_name=""RAC"" /></header><body><analysis_info>",
            "<rider rider_name=""Ann"" rider_surname=""Berg"" rider_number=""7""><run tyre_rear_Compound=""Soft"" tyre_rear_IsNew=""1"">",
            lap(1, 1000000, "14:01:40:0000", "0"), lap(2, 990000, "14:03:19:0000", "1"),
            "</run></rider>",
            "<rider rider_name=""Eva"" rider_surname=""Fors"" rider_number=""12""><run>",
            lap(1, 1020000, "14:01:42:0000", "0"), lap(2, 1010000, "14:03:23:0000", "0"),
            "</run></rider>",
            "</analysis_info></body></XML_DOCUMENT>"})

        Dim messages = result.TimingMessages
        ' The description joins the event name and the session name with " - ".
        Assert.Equal("Test GP - RAC", Assert.IsType(Of SessionInfoMessage)(messages(0)).SessionDescription)
        Assert.Equal({"7", "12"}, messages.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID))
        Dim crossings = messages.OfType(Of BasicTimeCrossingMessage).ToList()
        ' Ordered by session time: 100 (7), 102 (12), 199 (7), 203 (12).
        Assert.Equal({"7", "12", "7", "12"}, crossings.Select(Function(c) c.CarID))
        ' Session times add up each rider's lap times (stored in 1/10000 s).
        Assert.Equal({100.0, 102.0, 199.0, 203.0}, crossings.Select(Function(c) Math.Round(c.SessionTime, 3)))
        ' One speed-trap reading per lap; the stored 301500 is read as 301.5.
        Assert.Equal({301.5, 301.5, 301.5, 301.5}, messages.OfType(Of SpeedTrapCrossingMessage).Select(Function(s) s.LastSpeed))
        ' The pit lap comes in through the pits and goes out again after the line.
        Assert.True(crossings(2).IsCrossingInPits)
        ' Only Ann's lap 2 has pit="1", so one pit-out follows.
        Assert.Single(messages.OfType(Of PitOutMessage))
        ' Each run's tyres start one stint: they go with its first lap only.
        Assert.Equal({"7", "12"}, messages.OfType(Of StintTyresMessage).Select(Function(t) t.CarID))
    End Sub

    <Fact>
    Public Sub WigeXmlEntriesWithoutACarNumberAreLeftOut()
        ' Timing feed: the second DRIVER has no STNR.
        Dim result = CsvImportTests.ImportFiles(New Guid("7EA9AE68-5AC3-4791-8BF8-318921436A09"),
            {"<WIGE><SESSION><EVENT>Test Race</EVENT>",
             "<DRIVER><STNR>7</STNR><CLASS>GT3</CLASS><ENTRANT>Team Red</ENTRANT></DRIVER>",
             "<DRIVER><CLASS>GT3</CLASS><ENTRANT>Team Blue</ENTRANT></DRIVER>",
             "</SESSION></WIGE>"},
            {"<FILE><WIGE>",
             "<TIME><STNR>7</STNR><LAP>1</LAP><TYPE>ITZ</TYPE><LAPTIME>1:40.000</LAPTIME><DAYTIME>14:01:40.000</DAYTIME></TIME>",
             "<TIME><STNR>7</STNR><LAP>2</LAP><TYPE>ITZ</TYPE><LAPTIME>1:39.000</LAPTIME><DAYTIME>14:03:19.000</DAYTIME></TIME>",
             "</WIGE></FILE>"})

        ' The DRIVER without STNR yields no competitor; only car 7 remains.
        Assert.Equal({"7"}, result.TimingMessages.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID))
        ' Lap times 1:40.000 and 1:39.000 add up to session times of 100 and 199.
        Assert.Equal({100.0, 199.0}, result.TimingMessages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) Math.Round(c.SessionTime, 3)))

        ' Sector analysis: the second result has no nr.
        result = CsvImportTests.Import(New Guid("96E97004-C8B4-42FC-B841-FF105C90B087"), "Race.xml", {
            "<SectorAnalysis><Event><Name>Test</Name><Heat><Name>Race</Name><actual_start>2019-01-07 14:00:00</actual_start>",
            "<result><nr>7</nr><name>Anna Berg</name><Lap><lapNum>1</lapNum><TOD>2019-01-07 - 14:01:40.000</TOD><lapTime>1:40.000</lapTime></Lap></result>",
            "<result><name>Eva Fors</name><Lap><lapNum>1</lapNum><TOD>2019-01-07 - 14:01:42.000</TOD><lapTime>1:42.000</lapTime></Lap></result>",
            "</Heat></Event></SectorAnalysis>"})

        ' The result without nr is dropped along with its lap.
        Assert.Equal({"7"}, result.TimingMessages.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID))
        ' The lap's TOD of 14:01:40 lies 100 s after actual_start, matching its 1:40.000 lap time.
        Assert.Equal({100.0}, result.TimingMessages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) Math.Round(c.SessionTime, 3)))
    End Sub

    <Fact>
    Public Sub WigeSectorXmlWithAnUnreadableStartTimeFailsTheImport()
        ' "soon" cannot be read as a start time.
        Dim result = CsvImportTests.Import(New Guid("96E97004-C8B4-42FC-B841-FF105C90B087"), "Race.xml", {
            "<SectorAnalysis><Event><Name>Test</Name><Heat><Name>Race</Name><actual_start>soon</actual_start>",
            "<result><nr>7</nr><name>Anna Berg</name><Lap><lapNum>1</lapNum><TOD>2019-01-07 - 14:01:40.000</TOD><lapTime>1:40.000</lapTime></Lap></result>",
            "</Heat></Event></SectorAnalysis>"})

        ' A failed import gives no messages at all, only the explanation in ImportInformation.
        Assert.Null(result.TimingMessages)
        Assert.Equal("No session start time was provided in the file.", result.ImportInformation.Single().UserInformation)
    End Sub
End Class
