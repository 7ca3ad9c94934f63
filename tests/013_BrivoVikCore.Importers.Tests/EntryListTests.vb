Imports System.Drawing
Imports System.IO
Imports BrivoVik.Core
Imports GalveZa.Core.Definitions.Communication.Messages
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Public Class EntryListTests

    <Fact>
    Public Sub HHCsvEntryListGivesClassesFirstThenEachCarWithItsDrivers()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".csv")
        File.WriteAllLines(path, {
            "Car,Report Name,Class,Tyre,Team,Make,Colour,Driver 1 Name,Driver 1 Report Name,Driver 2 Name",
            "7,Car Seven,LMP2,M,Team Red,Oreca,#FF0000,Anna Berg,A. BERG,Carl Dahl",
            "12,,GT3,D,,Porsche,,Eva Fors"})
        Try
            Dim messages = New HHCSVEntryListImport().Importfile(path)

            Assert.Equal({"LMP2", "GT3"}, messages.OfType(Of ClassInformationMessage).Select(Function(c) c.ClassID))
            Assert.IsType(Of ClassInformationMessage)(messages(1))

            Dim cars = messages.OfType(Of CompetitorMessage).ToList()
            Assert.Equal({"7", "12"}, cars.Select(Function(c) c.CompetitorID))
            Assert.Equal("Car Seven", cars(0).ReportName)
            Assert.Equal("Team Red", cars(0).TeamName)
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), cars(0).CarColour.ToArgb())
            ' A missing report name falls back to the car, a missing team to the "not set" mark.
            Assert.Equal("12", cars(1).ReportName)
            Assert.Equal("%^&*&^%", cars(1).TeamName)

            Dim drivers = messages.OfType(Of DriverMessage).ToList()
            Assert.Equal({"Anna Berg", "Carl Dahl", "Eva Fors"}, drivers.Select(Function(d) d.LastName))
            Assert.Equal({"7", "7", "12"}, drivers.Select(Function(d) d.CarID))
            ' Without a report name column the driver's name stands for it.
            Assert.Equal({"A. BERG", "Carl Dahl", "Eva Fors"}, drivers.Select(Function(d) d.ReportName))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub FiaEntryListPdfGivesTheClassTheCarAndItsDriver()
        Dim builder As New PdfDocumentBuilder()
        Dim font = builder.AddStandard14Font(Standard14Font.Helvetica)
        ' Helvetica's encoding has no degree sign; Symbol's has.
        Dim symbol = builder.AddStandard14Font(Standard14Font.Symbol)
        Dim page = builder.AddPage(PageSize.A4)
        page.AddText("N", 10, New PdfPoint(25, 700), font)
        page.AddText("°", 10, New PdfPoint(25 + 7.22, 700), symbol)
        page.AddText(" LMP2 NAT DRIVERS", 10, New PdfPoint(25 + 7.22 + 4, 700), font)
        page.AddText("22 United Autosports Oreca M Jean Paul DUPONT (FRA) P", 10, New PdfPoint(25, 680), font)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
        File.WriteAllBytes(path, builder.Build())
        Try
            Dim messages = New FIAEntryListImport().Importfile(path)

            Assert.Equal("LMP2", Assert.IsType(Of ClassInformationMessage)(messages(0)).ClassID)
            Dim car = Assert.Single(messages.OfType(Of CompetitorMessage))
            Assert.Equal("22", car.CompetitorID)
            Assert.Equal("LMP2", car.CategoryID)
            ' The number and the last two words before the tyre code are dropped from the car text.
            Assert.Equal("United Autosports", car.TeamName)
            ' A name not in the driver database keeps its last two words, the surname upper case.
            Dim driver = Assert.Single(messages.OfType(Of DriverMessage))
            Assert.Equal("Paul DUPONT", driver.LastName)
            Assert.Equal("22", driver.CarID)
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
