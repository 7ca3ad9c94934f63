Imports System.Collections.ObjectModel
Imports System.IO.Compression
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The Swiss Timing feed from the files its FTP server hands out: zipped XML entry lists named
''' ENTRY_LIST_V_n.zip, each holding ENTRY_LIST_V_n.xml.
''' </summary>
Public Class SwissTimingFilesTests

    Private Shared Function WriteEntryList(aFolder As String, aVersion As Integer, aXml As String) As String
        Dim zipPath = Path.Combine(aFolder, $"ENTRY_LIST_V_{aVersion}.zip")
        Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            Using writer As New StreamWriter(zip.CreateEntry($"ENTRY_LIST_V_{aVersion}.xml").Open())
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
            Dim older = WriteEntryList(folder, 2, "<Entries>" & Entry("3", "GT4", "Old Team") & "</Entries>")
            Dim newest = WriteEntryList(folder, 10, "<Entries>" & Entry("7", "GT3", "Team A") & Entry("11", "GT3", "Team B") & "</Entries>")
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
End Class
