Imports System.IO
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' The importer tests share DataImportFactory's registry, which each fills as the start does, so
''' they do not run side by side.
''' </summary>
<Collection("DataImportFactory")>
Public Class CsvImportTests

    Private Shared ReadOnly AlKamelID As New Guid("335AF1CC-835F-477F-8D1A-321478172E7B")

    ''' <summary>
    ''' As the program's start fills the registry and the import dialog picks an importer by ID.
    ''' </summary>
    Friend Shared Function Import(anImporterID As Guid, aFileName As String, aLines As String(), Optional aSessionType As eSessionType = eSessionType.Race, Optional aStartTime As String = Nothing) As DataImportResult
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString(), aFileName)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        ' Timing services hand out Windows files: CR LF at each line end.
        File.WriteAllText(path, String.Join(vbCrLf, aLines) & vbCrLf)
        Try
            Return DataImportFactory.GetDataImporter(anImporterID).StartDataImport(If(aStartTime Is Nothing, {path}, {path, aStartTime}), True, aSessionType, False)
        Finally
            Directory.Delete(IO.Path.GetDirectoryName(path), True)
        End Try
    End Function

    ''' <summary>
    ''' As Import, for importers that read more than one file: the paths go in the given order.
    ''' </summary>
    Friend Shared Function ImportFiles(anImporterID As Guid, ParamArray aFiles As String()()) As DataImportResult
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Try
            Dim paths = aFiles.Select(Function(f, i) IO.Path.Combine(folder, $"File{i}.csv")).ToArray()
            For i = 0 To aFiles.Length - 1
                File.WriteAllText(paths(i), String.Join(vbCrLf, aFiles(i)) & vbCrLf)
            Next
            Return DataImportFactory.GetDataImporter(anImporterID).StartDataImport(paths, True, eSessionType.Race, False)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Function

    <Fact>
    Public Sub StartFillsTheRegistryFromTheImportersAttributes()
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())

        Dim alKamel = DataImportFactory.DataImporterDefinitions(AlKamelID)
        Assert.Equal("WEC/ELMS Al Kamel", alKamel.Name)
        Assert.Equal("CSV|*.csv", Assert.IsType(Of ProtocolFileDescription)(Assert.Single(alKamel.ProtocolImportDescriptionsRaceSession)).FileType)
        ' The abstract base carries no attribute and is not listed.
        Assert.DoesNotContain(DataImportFactory.DataImporterDefinitions.Values, Function(d) d.InterfaceType Is GetType(AbstractCSVImporter))
        Assert.Null(DataImportFactory.GetDataImporter(Guid.NewGuid()))
    End Sub

    <Fact>
    Public Sub AlKamelCsvGivesCarsLapsAndCrossingsInRaceOrder()
        Dim result = Import(AlKamelID, "Race.csv", {
            "NUMBER;DRIVER_NUMBER;LAP_NUMBER;LAP_TIME;LAP_IMPROVEMENT;CROSSING_FINISH_LINE_IN_PIT;S1;S2;S3;ELAPSED;HOUR;DRIVER_NAME;PIT_TIME;CATEGORY;TEAM;MANUFACTURER;FLAG_AT_FL",
            "7;1;1;1:40.000;0;;30.000;40.000;30.000;1:40.000;12:01:40.000;Anna BERG;;LMP2;Team Red;Oreca;GF",
            "7;1;2;1:39.000;0;;29.000;40.000;30.000;3:19.000;12:03:19.000;Anna BERG;;LMP2;Team Red;Oreca;GF",
            "12;1;1;1:42.000;0;;31.000;41.000;30.000;1:42.000;12:01:42.000;Eva FORS;;GT3;Team Blue;Porsche;GF",
            "12;1;2;1:41.000;0;;31.000;40.000;30.000;3:23.000;12:03:23.000;Eva FORS;;GT3;Team Blue;Porsche;FCY"})

        Dim messages = result.TimingMessages
        Dim session = Assert.IsType(Of SessionInfoMessage)(messages(0))
        Dim cars = messages.OfType(Of CompetitorMessage).ToList()
        Assert.Equal({"7", "12"}, cars.Select(Function(c) c.CompetitorID))
        Assert.Equal({"LMP2", "GT3"}, cars.Select(Function(c) c.CategoryID))
        Assert.Equal({"Team Red", "Team Blue"}, cars.Select(Function(c) c.TeamName))

        ' Laps of all cars in the order they crossed the line: the race order lap by lap.
        Dim crossings = messages.OfType(Of BasicTimeCrossingMessage).ToList()
        Assert.Equal({"7", "12", "7", "12"}, crossings.Select(Function(c) c.CarID))
        Assert.Equal({100.0, 102.0, 199.0, 203.0}, crossings.Select(Function(c) c.SessionTime))
        Assert.Equal(3 * 4, messages.OfType(Of AdvSectorTimeLineCrossing).Count())
        ' The flag at the line of car 12's second lap turns that lap's heartbeat to full course yellow.
        Assert.Equal(eTrackStatus.FullCourseYellow, messages.OfType(Of HeartbeatMessage).Last().TrackStatus)
    End Sub

    <Fact>
    Public Sub ImsaTimingCsvGivesEachLapAsItCrossedWithPitStops()
        Dim result = Import(New Guid("DCC37CBB-FBAD-4BEF-9C1D-AB5363FAF5DB"), "Race.csv", {
            "NUMBER,CLASS,DRIVER,LAP,LAP_TIME,ELAPSED,FLAG,LOCATION,S01,S02,S03",
            "3,GTP,A. Berg,1,1:40.000,1:40.000,green,,30.000,40.000,30.000",
            "9,GTD,E. Fors,1,1:42.000,1:42.000,yellow,,31.000,41.000,30.000",
            "3,GTP,A. Berg,2,1:39.000,3:19.000,green,pit,29.000,40.000,30.000"})

        Dim messages = result.TimingMessages
        Assert.Equal("Race", Assert.IsType(Of SessionInfoMessage)(messages(0)).SessionDescription)
        Assert.Equal(3, Assert.IsType(Of AdvTrackInformationMessage)(messages(1)).OrderedListOfOnTrackSectors.Count)
        Assert.Equal({"3", "9"}, messages.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID).Distinct())
        Dim crossings = messages.OfType(Of BasicTimeCrossingMessage).ToList()
        Assert.Equal({"3", "9", "3"}, crossings.Select(Function(c) c.CarID))
        Assert.Equal({100.0, 102.0, 199.0}, crossings.Select(Function(c) c.SessionTime))
        Assert.Equal({CInt(eTrackStatus.Green), CInt(eTrackStatus.Yellow), CInt(eTrackStatus.Green)}, messages.OfType(Of HeartbeatMessage).Select(Function(h) CInt(h.TrackStatus)))
        ' The pit row gives a pit in before its crossing and a pit out after it.
        Dim pitIn = messages.IndexOf(Assert.Single(messages.OfType(Of PitInMessage)))
        Dim pitOut = messages.IndexOf(Assert.Single(messages.OfType(Of PitOutMessage)))
        Assert.True(pitIn < messages.IndexOf(crossings(2)) AndAlso messages.IndexOf(crossings(2)) < pitOut)
    End Sub

    <Fact>
    Public Sub ImsaRowsWithMissingColumnsOrNoLapTimeGiveNoCrossing()
        Dim result = Import(New Guid("DCC37CBB-FBAD-4BEF-9C1D-AB5363FAF5DB"), "Race.csv", {
            "NUMBER,CLASS,DRIVER,LAP,LAP_TIME,ELAPSED,FLAG,LOCATION,S01,S02,S03",
            "3,GTP,A. Berg,1,1:40.000,1:40.000,green,,30.000,40.000,30.000",
            "9,GTD,E. Fors",
            "3,GTP,A. Berg,2,,3:19.000,green,,29.000,40.000,30.000",
            "no commas here"})

        Dim messages = result.TimingMessages
        Assert.Equal({100.0}, messages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) c.SessionTime))
        ' The short row still names its car; the row without a comma gives nothing.
        Assert.Equal({"3", "9", "3"}, messages.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID))
        ' Sector times stand for each full row, with the lap time missing or not.
        Assert.Equal(6, messages.OfType(Of AdvSectorTimeLineCrossing).Count())
    End Sub

    <Fact>
    Public Sub OnlyLapsMissingFromTheFileGetAnEmptyLapUpdate()
        Dim result = Import(AlKamelID, "Race.csv", {
            "NUMBER;DRIVER_NUMBER;LAP_NUMBER;LAP_TIME;LAP_IMPROVEMENT;CROSSING_FINISH_LINE_IN_PIT;S1;S2;S3;ELAPSED;HOUR;DRIVER_NAME;PIT_TIME;CATEGORY;TEAM;MANUFACTURER;FLAG_AT_FL",
            "7;1;1;1:40.000;0;;30.000;40.000;30.000;1:40.000;12:01:40.000;Anna BERG;;LMP2;Team Red;Oreca;GF",
            "7;1;2;1:39.000;0;;29.000;40.000;30.000;3:19.000;12:03:19.000;Anna BERG;;LMP2;Team Red;Oreca;GF",
            "7;1;4;1:39.000;0;;29.000;40.000;30.000;6:38.000;12:06:38.000;Anna BERG;;LMP2;Team Red;Oreca;GF"})

        ' Lap 3 is not in the file; laps 1 and 2, already sent, keep their times.
        Assert.Equal({3}, result.TimingMessages.OfType(Of LaptimeResultsUpdateMessage).Select(Function(u) u.NumberOfLaps))
    End Sub

    <Fact>
    Public Sub AlKamelCsvWithQuotedFieldsKeepsTheFlagAndTakesAnEmptyPitTimeAsNoStop()
        Dim result = Import(AlKamelID, "Race.csv", {
            """NUMBER"";""DRIVER_NUMBER"";""LAP_NUMBER"";""LAP_TIME"";""LAP_IMPROVEMENT"";""CROSSING_FINISH_LINE_IN_PIT"";""S1"";""S2"";""S3"";""ELAPSED"";""HOUR"";""DRIVER_NAME"";""PIT_TIME"";""CATEGORY"";""TEAM"";""MANUFACTURER"";""FLAG_AT_FL""",
            """7"";""1"";""1"";""1:40.000"";""0"";"""";""30.000"";""40.000"";""30.000"";""1:40.000"";""12:01:40.000"";""Anna BERG"";"""";""LMP2"";""Team Red"";""Oreca"";""GF""",
            """7"";""1"";""2"";""1:39.000"";""0"";"""";""29.000"";""40.000"";""30.000"";""3:19.000"";""12:03:19.000"";""Anna BERG"";"""";""LMP2"";""Team Red"";""Oreca"";""FCY"""})

        Dim messages = result.TimingMessages
        Assert.Equal({100.0, 199.0}, messages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) c.SessionTime))
        ' An empty quoted pit time is no pit stop.
        Assert.Empty(messages.OfType(Of PitOutMessage))
        Assert.Equal(eTrackStatus.FullCourseYellow, messages.OfType(Of HeartbeatMessage).Last().TrackStatus)
    End Sub

    <Fact>
    Public Sub RisCsvLapLinesWithoutADriverColumnAreImported()
        Dim result = Import(New Guid("271516B7-91B6-4B70-8F8B-BB8F36D019E5"), "Race.csv", {
            "RIS export",
            "7;Team Red",
            ";1;30.000;40.000;30.000;1:40.000;14:01:40.000;;250",
            ";2;29.000;40.000;30.000;1:39.000;14:03:19.000;;251"}, eSessionType.Race, "14:00:00")

        Assert.Equal({100.0, 199.0}, result.TimingMessages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) Math.Round(c.SessionTime, 3)))
    End Sub

    <Fact>
    Public Sub TimeServiceSectorAnalysisWithoutOptionalColumnsAndAnEmptyRaceTimeKeepsLaterLapsInTheirRace()
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim resultFile = IO.Path.Combine(folder, "Race.csv")
        Dim sectorFile = IO.Path.Combine(folder, "Sectors.csv")
        File.WriteAllText(resultFile, "nr,class" & vbCrLf & "7,GT3" & vbCrLf)
        ' No name, brand or pit columns; lap 2 has no race time.
        File.WriteAllText(sectorFile, String.Join(vbCrLf, {
            "nr,lapnumber,time_of_day,racetime,laptime,sector_1_time,sector_2_time,sector_3_time,drivername",
            "7,1,12:01:40.000,1:40.000,1:40.000,30.000,40.000,30.000,Anna Berg",
            "7,2,12:03:19.000,,1:39.000,29.000,40.000,30.000,Anna Berg",
            "7,3,12:04:57.000,4:57.000,1:38.000,29.000,39.000,30.000,Anna Berg"}) & vbCrLf)
        Dim result As DataImportResult
        Try
            result = DataImportFactory.GetDataImporter(New Guid("B44EA1DD-92C3-4D10-8F86-4A1C712841A4")).StartDataImport({resultFile, sectorFile}, True, eSessionType.Race, False)
        Finally
            Directory.Delete(folder, True)
        End Try

        Dim messages = result.TimingMessages
        Assert.Equal("GT3", messages.OfType(Of CompetitorMessage).Single().CategoryID)
        Assert.Equal(9, messages.OfType(Of AdvSectorTimeLineCrossing).Count())
        ' The empty race time is no wrap past midnight: lap 3 stays at its own race time.
        Assert.Equal(297.0, messages.OfType(Of BasicTimeCrossingMessage).Single(Function(c) c.LapTime = 98.0).SessionTime, 3)
    End Sub

    <Fact>
    Public Sub SuperGTLapsRowEndingBeforeItsElapsedTimeIsLeftOutAndTheOtherLapsImported()
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim mainFile = IO.Path.Combine(folder, "Race.csv")
        File.WriteAllText(mainFile, "CarNo,Cat,a,b,c,d,e,f,Team,g,Car" & vbCrLf & "7,GT300,,,,,,,Team Red,,Toyota" & vbCrLf)
        ' Elapsed time sits four columns after Sector3; lap 2 ends with its last sector.
        File.WriteAllText(IO.Path.Combine(folder, "CarNo7.csv"), String.Join(vbCrLf, {
            "LapNo,x,Box,Driver,LapTime,Sector1,Sector2,Sector3,a,b,c,Elapsed,Speed",
            "1,,,1,1'40.000,30.000,40.000,30.000,,,,1'40.000,250",
            "2,,,1,1'39.000,29.000,40.000,30.000",
            "3,,,1,1'38.000,29.000,39.000,30.000,,,,4'57.000,251"}) & vbCrLf)
        Dim result As DataImportResult
        Try
            result = DataImportFactory.GetDataImporter(New Guid("CB509717-9AB6-47B8-A182-06C28EE41806")).StartDataImport({mainFile}, True, eSessionType.Race, False)
        Finally
            Directory.Delete(folder, True)
        End Try

        Dim messages = result.TimingMessages
        Assert.Equal({100.0, 297.0}, messages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) Math.Round(c.SessionTime, 3)))
        Assert.Equal({2}, messages.OfType(Of LaptimeResultsUpdateMessage).Select(Function(u) u.NumberOfLaps))
    End Sub

    <Fact>
    Public Sub PerugiaCsvOutLapBeforeTheFirstValidLapIsTimedFromTheSameStart()
        ' The out lap's time is not flagged valid; the start comes from lap 2: 10:03:50 less 1:40.
        Dim result = Import(New Guid("37F1A7CF-146E-4F94-85ED-B3214656026B"), "Race.csv", {
            "Number,Lap,S1,S1_IsValid,S2,S2_IsValid,S3,S3_IsValid,LapTime,LapTime_IsValid,IsBox,Speed,LocalTime",
            "7,1,40.000,YES,50.000,YES,40.000,YES,2:10.000,NO,,250,10:02:10.000",
            "7,2,30.000,YES,40.000,YES,30.000,YES,1:40.000,YES,,250,10:03:50.000",
            "7,3,30.000,YES,40.000,YES,30.000,YES,1:40.000,YES,,250,10:05:30.000"})

        Assert.Equal({0.0, 100.0, 200.0}, result.TimingMessages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) Math.Round(c.SessionTime, 3)))
    End Sub

    Private Shared ReadOnly SwissTimingID As New Guid("2D23281B-089D-4D3E-AFBB-767CD8D8B379")
    Private Const SwissTimingHeader As String = "Pos;Nr;Class;Driver;LapDriverId;Driver1;Driver2;Car;Lap;Time;Sector1Time;SpeedTrap1;Sector2Time;SpeedTrap2;Sector3Time;SpeedTrap3;TopSpeed"

    ''' <summary>
    ''' A SwissTiming sector row: three sectors with their speeds, and the given cells after the top speed.
    ''' </summary>
    Private Shared Function SwissTimingRow(aCar As String, aDriverId As String, aLap As Integer, ParamArray aMore() As String) As String
        Return String.Join(";", {"1", aCar, "GT3", "", aDriverId, "Anna", "Ben", "Porsche", CStr(aLap), "1:40.000", "30.000", "250", "40.000", "200", "30.000", "260", "270"}.Concat(aMore))
    End Function

    <Fact>
    Public Sub SwissTimingSectorFileTakesInLapsFromThePitInColumnOrADriverChangeOfTheSameCar()
        ' An empty PitIn cell is a lap without a stop; only the lap marked True comes into the pits.
        Dim result = Import(SwissTimingID, "Race.csv", {
            SwissTimingHeader & ";PitIn",
            SwissTimingRow("7", "1", 1, ""),
            SwissTimingRow("7", "1", 2, "True"),
            SwissTimingRow("7", "1", 3, "")})
        Dim crossings = result.TimingMessages.OfType(Of BasicTimeCrossingMessage).ToList()
        Assert.Equal({100.0, 200.0, 300.0}, crossings.Select(Function(c) c.SessionTime))
        Assert.Equal({False, True, False}, crossings.Select(Function(c) c.IsCrossingInPits))

        ' Without a PitIn column a driver change marks the lap before it, but only within one car:
        ' car 7's last lap is no in lap because car 12 has another driver.
        result = Import(SwissTimingID, "Race.csv", {
            SwissTimingHeader,
            SwissTimingRow("7", "1", 1),
            SwissTimingRow("7", "1", 2),
            SwissTimingRow("12", "2", 1),
            SwissTimingRow("12", "2", 2)})
        Assert.Empty(result.TimingMessages.OfType(Of PitInMessage))
    End Sub

    <Fact>
    Public Sub SwissTimingPitListWithTwoStopsKeepsTheDriverOfEachStint()
        ' No driver columns: the pit list names the drivers. Laps of 100 s, stops after laps 2 and 4.
        Dim result = ImportFiles(SwissTimingID,
            {SwissTimingHeader.Replace(";LapDriverId;Driver1;Driver2", ";a;b;c"),
             SwissTimingRow("7", "", 1), SwissTimingRow("7", "", 2), SwissTimingRow("7", "", 3),
             SwissTimingRow("7", "", 4), SwissTimingRow("7", "", 5)},
            {"Car;In driver;;Pit in;Out driver;;Pit out;;",
             "7;Anna;;3:25.000;Ben;;4:10.000;;",
             "7;Ben;;7:05.000;Cleo;;7:50.000;;"})

        Dim messages = result.TimingMessages
        Dim crossings = messages.OfType(Of BasicTimeCrossingMessage).ToList()
        Assert.Equal({False, True, False, True, False}, crossings.Select(Function(c) c.IsCrossingInPits))
        ' Each lap's driver is the one named just before its crossing.
        Dim drivers = crossings.Select(Function(c) messages.Take(messages.IndexOf(c)).OfType(Of DriverMessage).Last().LastName)
        Assert.Equal({"Anna", "Anna", "Ben", "Ben", "Cleo"}, drivers)
    End Sub

    <Fact>
    Public Sub SwissTimingLapWithoutAThirdTrapSpeedIsAnInLap()
        ' No pit list and no PitIn column: on lap 2 the car turned into the pit lane before the third trap.
        Dim result = Import(SwissTimingID, "Race.csv", {
            SwissTimingHeader,
            SwissTimingRow("7", "1", 1),
            SwissTimingRow("7", "1", 2).Replace(";260;", ";;"),
            SwissTimingRow("7", "1", 3)})
        Assert.Equal({False, True, False}, result.TimingMessages.OfType(Of BasicTimeCrossingMessage).Select(Function(c) c.IsCrossingInPits))
    End Sub

    <Fact>
    Public Sub WigeCsvRowsCutShortAreImportedWithWhatTheyHold()
        ' The standard layout: car 0, driver number 2, driver names 3-10, team 12, lap 15, time of
        ' day 16, lap time 19, class 21, then each sector's time with its speed two columns later.
        Dim row = Function(aCar As String, aLap As Integer, aTimeOfDay As String, aLapTime As String, aLength As Integer) As String
                      Dim cells = Enumerable.Repeat("", 34).ToArray()
                      cells(0) = aCar : cells(2) = "1" : cells(3) = "Berg" : cells(4) = "Anna" : cells(12) = "Team Red"
                      cells(15) = CStr(aLap) : cells(16) = aTimeOfDay : cells(19) = aLapTime : cells(21) = "GT3"
                      cells(23) = "30.000" : cells(25) = "250" : cells(27) = "40.000" : cells(29) = "200" : cells(31) = "30.000" : cells(33) = "260"
                      Return String.Join(";", cells.Take(aLength))
                  End Function
        ' The last two rows end early: car 7's second lap before its last speed, car 12's lap
        ' before its class.
        Dim result = Import(New Guid("75D1A2C2-EE9D-4335-AB4A-A100154F1325"), "Race.csv", {
            "STNR;x;FAHRER_NR",
            row("7", 1, "14:01:40.000", "1:40.000", 34),
            row("7", 2, "14:03:20.000", "1:40.000", 32),
            row("12", 1, "14:01:42.000", "1:42.000", 20)}, eSessionType.Race, "3")

        Dim messages = result.TimingMessages
        Dim crossings = messages.OfType(Of BasicTimeCrossingMessage).ToList()
        Assert.Equal({"7", "12", "7"}, crossings.Select(Function(c) c.CarID))
        Assert.Equal({100.0, 102.0, 200.0}, crossings.Select(Function(c) Math.Round(c.SessionTime, 3)))
        Assert.Equal({"Speed1", "Speed2", "Speed3", "Speed1", "Speed2"}, messages.OfType(Of SpeedTrapCrossingMessage).Where(Function(s) s.CarID = "7").Select(Function(s) s.SpeedTrapName))
    End Sub
End Class
