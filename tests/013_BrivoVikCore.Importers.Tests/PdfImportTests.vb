Imports System.IO
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

''' <summary>
''' Tests in one xUnit collection run one after another, and XmlImportTests joins the same
''' collection, so the importer definitions loaded into DataImportFactory are not used by two tests
''' at once.
''' </summary>
<Collection("DataImportFactory")>
Public Class PdfImportTests

    <Fact>
    Public Sub F2TestSectorAnalysisPdfGivesEachCarsLapsFromTheCommonStart()
        ' A sector analysis page: a driver line "name number", then one line a lap:
        ' lap, S1, speed, S2, S3, ..., speeds.
        Dim builder As New PdfDocumentBuilder()
        Dim font = builder.AddStandard14Font(Standard14Font.Helvetica)
        Dim page = builder.AddPage(PageSize.A4)
        ' Each line sits 20 points below the one before (760, 740, … 660), so the page text reads
        ' top to bottom in the order listed.
        Dim y = 760
        For Each line In {"Anna Berg 7",
                          "1 30.000 250.5 40.000 30.000 33.000 260.1 270.2 280.3",
                          "2 29.000 251.5 40.000 30.000 33.000 261.1 271.2 281.3",
                          "Eva Fors 12",
                          "1 31.000 240.5 41.000 30.000 33.000 250.1 260.2 270.3",
                          "2 31.000 241.5 40.000 30.000 33.000 251.1 261.2 271.3"}
            page.AddText(line, 10, New PdfPoint(25, y), font)
            y -= 20
        Next
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
        File.WriteAllBytes(path, builder.Build())
        Try
            ' The importer definitions are loaded from the core assembly's types before an
            ' importer can be looked up by its GUID.
            DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
            Dim result = DataImportFactory.GetDataImporter(New Guid("AF0D09CE-0C66-4989-8401-D90FB64E09E7")).StartDataImport({path}, True, eSessionType.Race, False)

            Dim messages = result.TimingMessages
            Assert.Equal({"7", "12"}, messages.OfType(Of CompetitorMessage).Select(Function(c) c.CompetitorID))
            ' Distinct keeps the check to the names, however many driver messages each car
            ' produces.
            Assert.Equal({"Anna Berg", "Eva Fors"}, messages.OfType(Of DriverMessage).Select(Function(d) d.LastName).Distinct())
            ' All cars start together: car 12's first lap is set to car 7's, 100 s; the laps after
            ' keep their own sector sums.
            Dim crossings = messages.OfType(Of BasicTimeCrossingMessage).ToList()
            ' Crossings come in session-time order, so the two cars' laps interleave.
            Assert.Equal({"7", "12", "7", "12"}, crossings.Select(Function(c) c.CarID))
            ' Car 7: lap 1 is 30+40+30 = 100, lap 2 adds 29+40+30 = 99, giving 199; car 12's lap 1
            ' (31+41+30 = 102) is aligned to 100, and lap 2 adds 31+40+30 = 101, giving 201.
            Assert.Equal({100.0, 100.0, 199.0, 201.0}, crossings.Select(Function(c) Math.Round(c.SessionTime, 3)))
            ' Four laps with three sector crossings each.
            Assert.Equal(4 * 3, messages.OfType(Of AdvSectorTimeLineCrossing).Count())
        Finally
            ' The temporary PDF is removed even when an assertion fails.
            File.Delete(path)
        End Try
    End Sub
End Class
