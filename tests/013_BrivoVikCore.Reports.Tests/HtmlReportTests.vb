Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core
Imports Xunit

''' <summary>
''' A report with a table and a chart written as HTML: the shipped template filled with the
''' pages, and the report's data put where the template's HH DATA marker stood.
''' </summary>
Public Class HtmlReportTests

    <Fact>
    Public Sub AReportWithATableAndAChartIsWrittenWithItsDataAtTheMarker()
        Dim lReport As New Report("Race Report", New ServerCarProfileManager(1))
        Dim lRows As New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"car", "7"}, {"best", 90.0}},
            New Dictionary(Of String, Object) From {{"car", "8"}, {"best", 85.0}}}
        Dim lColumns As New List(Of JSONTableColumnInfo) From {
            New JSONTableColumnInfo("Car", ReportingConstants.ColumnTypeEnum.String_, 50, "car"),
            New JSONTableColumnInfo("Best", ReportingConstants.ColumnTypeEnum.Number, 50, "best")}
        lReport.AddTable(New JSONTableItem(lRows, lColumns, New List(Of String), 1, "asc", "Best Laps"))
        Dim lPoints As New List(Of AbstractJSONChartDataPoint) From {New JSONChartDataPoint_Numeric(2, 90.0), New JSONChartDataPoint_Numeric(3, 92.0)}
        Dim lSeries As New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint)) From {
            New JSONLineChartSeries("Car 7", Drawing.Color.Red, BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, lPoints, eChartType.Line)}
        lReport.AddChart(New JSONLineChartItem(lSeries, "Lap Times", "Lap", "Lap Time", 180, 1.5, New Double() {2, 3}))

        Dim lFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "BrivoVik", "Reporting")
        Directory.CreateDirectory(lFolder)
        Dim lFile As String = Path.Combine(lFolder, "Race Report.html")
        File.Delete(lFile)
        Try
            lReport.WriteHTML("Race Report", "r1", Nothing, "GT3", New String() {}, ReportTrackingData.eReportSource.QuickReport, "c1")
        Catch ex As ComponentModel.Win32Exception
            ' The finished file is handed to the desktop to open; a machine without one refuses.
        End Try

        Dim lHtml As String = File.ReadAllText(lFile)
        Assert.DoesNotContain("/* HH DATA */", lHtml)
        Assert.Contains("<title>Race Report</title>", lHtml)
        Dim lData As String = lHtml.Substring(lHtml.IndexOf("window.hhData="))
        Assert.Contains("""aaData"":[{""car"":""7"",""best"":90.0},{""car"":""8"",""best"":85.0}]", lData)
        Assert.Contains("""Lap Times""", lData)
        Assert.Contains("""Car 7""", lData)
        Assert.Contains("<h2 class=""hh-page-title"">Best Laps</h2>", lHtml.Substring(lHtml.IndexOf("report-wrapper")))
        File.Delete(lFile)
    End Sub

End Class
