Imports System.Collections.ObjectModel
Imports System.IO.Compression
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The Swiss Timing feed from the files its FTP server hands out: zipped XML entry lists named
''' ENTRY_LIST_V_n.zip, each holding ENTRY_LIST_V_n.xml.
''' </summary>
Public Class SwissTimingFilesTests

    ''' <summary>Writes aName.zip holding aName.xml, as the timing system publishes its files.</summary>
    Private Shared Function WriteZipped(aFolder As String, aName As String, aXml As String) As String
        Dim zipPath = Path.Combine(aFolder, aName & ".zip")
        Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            Using writer As New StreamWriter(zip.CreateEntry(aName & ".xml").Open())
                writer.Write(aXml)
            End Using
        End Using
        Return zipPath
    End Function

    Private Shared Function Entry(aNumber As String, aClass As String, aTeam As String) As String
        Return $"<ENTR><Bib>{aNumber}</Bib><Car>Car {aNumber}</Car><Team>{aTeam}</Team><Class>{aClass}</Class></ENTR>"
    End Function

    <Fact>
    Public Sub NewestEntryListBecomesClassAndCompetitorMessagesOnce()
        Dim folder = Path.Combine(Path.GetTempPath(), "SwissTimingFiles_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim older = WriteZipped(folder, "ENTRY_LIST_V_2", "<Entries>" & Entry("3", "GT4", "Old Team") & "</Entries>")
            Dim newest = WriteZipped(folder, "ENTRY_LIST_V_10", "<Entries>" & Entry("7", "GT3", "Team A") & Entry("11", "GT3", "Team B") & "</Entries>")
            Dim options As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)))
            Dim parser As New SwissTimingFtpMessageParser(options)

            ' Version 10 is newer than version 2 although it sorts before it as text; other files are not entry lists.
            Dim messages = parser.ReadEntryList({older, newest, Path.Combine(folder, "RESULTS_V_4.zip")}, Nothing)

            Assert.Equal(New String() {"GT3"}, messages.OfType(Of ClassInformationMessage).Select(Function(c) c.ClassID).ToArray())
            Dim competitors = messages.OfType(Of CompetitorMessage).ToList()
            Assert.Equal(New String() {"11", "7"}, competitors.Select(Function(c) c.CompetitorNumber).OrderBy(Function(n) n).ToArray())
            Assert.Contains(competitors, Function(c) c.CompetitorNumber = "11" AndAlso c.TeamName = "Team B")

            ' A list already read gives nothing the next time.
            Assert.Null(parser.ReadEntryList({older, newest}, Nothing))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    Private Shared Function Pass(anId As Integer, aLap As Integer, anExtra As String) As String
        Return $"<PASS><ST>f</ST><ID>3f2504e0-4f89-11d3-9a0c-0305e82c330{anId}</ID><BB>7</BB><DT>15.06.2024 14:01:30.000</DT><LP>{aLap}</LP><IT>30000</IT><LT>90000</LT>{anExtra}</PASS>"
    End Function

    <Fact>
    Public Sub TimingFileLapGivesOneCrossingAndTheInvalidScanDeletesThatLap()
        Dim folder = Path.Combine(Path.GetTempPath(), "SwissTimingFiles_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' The session is long past the one-hour track-limit reset when the laps arrive.
            Dim options As New CommunicationInterfaceOptions(New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String) From {{"reset tlw after", "1"}}))
            Dim full = WriteZipped(folder, "EVENT_LIST_TOTAL_V_1", "<Events>" & Pass(1, 3, "") & Pass(2, 4, "<INV />") & "</Events>")

            Dim laps = New SwissTimingFtpMessageParser(options).ParseTimingDataFile(full, Nothing, False, False).OfType(Of BasicTimeCrossingMessage)().ToList()

            ' Each lap is one crossing; the invalid one is kept out of best times.
            Assert.Equal(2, laps.Count)
            Assert.Equal(90.0, laps(0).LapTime, 3)
            Assert.True(laps(1).IgnoreForBest)

            ' The invalid-lap scan names the lap that the feed marked invalid.
            Dim scan = WriteZipped(folder, "EVENT_LIST_TOTAL_V_2", "<Events>" & Pass(2, 4, "<INV />") & "</Events>")
            Dim deleted = New SwissTimingFtpMessageParser(options).ParseTimingDataFile(scan, Nothing, False, True).OfType(Of DeletedLapMessage)().Single()
            Assert.Equal("7", deleted.CarID)
            Assert.Equal(4, deleted.LapNumber)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
