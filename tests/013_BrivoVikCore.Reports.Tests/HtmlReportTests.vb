Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core
Imports Xunit

''' <summary>
''' A report with a table and a chart written as HTML: the shipped template filled with the
''' pages, and the report's data put where the template's HH DATA marker stood.
''' </summary>
Public Class HtmlReportTests

    ''' <summary>
    ''' Folder under the user's documents where WriteHTML puts a report as "&lt;name&gt;.html". The
    ''' tests read and delete their files here, and the third test moves the whole folder aside and
    ''' back.
    ''' </summary>
    Private ReadOnly myReportFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "BrivoVik", "Reporting")

    ''' <summary>
    ''' The finished file is handed to the desktop's opener, here the tests' one.
    ''' </summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so the opener is installed before every test
        ' body, ahead of any WriteHTML call that hands its finished file on.
        DesktopOpener.Install()
    End Sub

    ''' <summary>
    ''' The page as a browser shows it, once its scripts have run: headless Chromium's DOM.
    ''' </summary>
    Private Shared Function RenderedDom(aFile As String) As String
        ' Each call gets its own empty profile folder, named by a new GUID, so repeated runs share
        ' no browser state. The folder is deleted once the process has finished with it.
        Dim lProfile As String = Path.Combine(Path.GetTempPath(), "BrivoVikChromium", Guid.NewGuid().ToString("N"))
        Dim lInfo As New Diagnostics.ProcessStartInfo("/usr/bin/chromium", "--headless --no-sandbox --disable-gpu --disable-background-networking --user-data-dir=""" & lProfile & """ --dump-dom """ & New Uri(aFile).AbsoluteUri & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using lProcess As Diagnostics.Process = Diagnostics.Process.Start(lInfo)
            ' Standard error is drained in the background. Otherwise a full error pipe could stall
            ' the browser while standard output is read to its end on this thread.
            lProcess.BeginErrorReadLine()
            Dim lDom As String = lProcess.StandardOutput.ReadToEnd()
            ' ReadToEnd only returns when the output closes. This then gives the process up to 60
            ' s to exit before its profile folder is removed.
            lProcess.WaitForExit(60000)
            Directory.Delete(lProfile, True)
            Return lDom
        End Using
    End Function

    ''' <summary>
    ''' The rows carry doubles, so the check below sees how numbers are serialised into the page's
    ''' data, not only strings.
    ''' </summary>
    <Fact>
    Public Sub AReportWithATableAndAChartIsWrittenWithItsDataAtTheMarker()
        Dim lReport As New Report("Race Report", New ServerCarProfileManager(1))
        Dim lRows As New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"car", "7"}, {"best", 90.0}},
            New Dictionary(Of String, Object) From {{"car", "8"}, {"best", 85.0}}}
        Dim lColumns As New List(Of JSONTableColumnInfo) From {
            New JSONTableColumnInfo("Car", ReportingConstants.ColumnTypeEnum.String_, 50, "car"),
            New JSONTableColumnInfo("Best", ReportingConstants.ColumnTypeEnum.Number, 50, "best")}
        ' Sorted on column index 1, Best, ascending. The title "Best Laps" is what the last assert
        ' finds as the page heading.
        lReport.AddTable(New JSONTableItem(lRows, lColumns, New List(Of String), 1, "asc", "Best Laps"))
        Dim lPoints As New List(Of AbstractJSONChartDataPoint) From {New JSONChartDataPoint_Numeric(2, 90.0), New JSONChartDataPoint_Numeric(3, 92.0)}
        Dim lSeries As New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint)) From {
            New JSONLineChartSeries("Car 7", Drawing.Color.Red, BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, lPoints, eChartType.Line)}
        ' The chart's title and its series name "Car 7" are both looked for in the data part of
        ' the file below.
        lReport.AddChart(New JSONLineChartItem(lSeries, "Lap Times", "Lap", "Lap Time", 180, 1.5, New Double() {2, 3}))

        Dim lFile As String = Path.Combine(myReportFolder, "Race Report.html")
        ' Any file left by an earlier run is removed first, so the read below can only see what
        ' this WriteHTML wrote.
        File.Delete(lFile)
        lReport.WriteHTML("Race Report", "r1", Nothing, "GT3", New String() {}, ReportTrackingData.eReportSource.QuickReport, "c1")

        Dim lHtml As String = File.ReadAllText(lFile)
        Assert.DoesNotContain("/* HH DATA */", lHtml)
        Assert.Contains("<title>Race Report</title>", lHtml)
        ' Everything from the data assignment on. The data asserts look only there, so a name that
        ' merely appears in the template text cannot make them pass.
        Dim lData As String = lHtml.Substring(lHtml.IndexOf("window.hhData="))
        ' The doubles 90.0 and 85.0 are written as 90.0 and 85.0, not 90 and 85. The rows stay in
        ' the order given, not the table's sort order.
        Assert.Contains("""aaData"":[{""car"":""7"",""best"":90.0},{""car"":""8"",""best"":85.0}]", lData)
        Assert.Contains("""Lap Times""", lData)
        Assert.Contains("""Car 7""", lData)
        ' Searched after "report-wrapper", so the heading must sit in the page body rather than
        ' anywhere earlier in the file.
        Assert.Contains("<h2 class=""hh-page-title"">Best Laps</h2>", lHtml.Substring(lHtml.IndexOf("report-wrapper")))
        File.Delete(lFile)
    End Sub

    <Fact>
    Public Sub TheRenderedPagesDrawTheScoreboardAndTheBestSectorsWithTheCarsRows()
        ' The rows are given as car 8 then car 7, with times as preformatted strings. Each table's
        ' sort can then be read from the order its rows come out in.
        Dim lReport As New Report("Tables Report", New ServerCarProfileManager(1))
        Dim lRows As New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"car", "8"}, {"best", "85.000"}},
            New Dictionary(Of String, Object) From {{"car", "7"}, {"best", "90.000"}}}
        Dim lColumns As New List(Of JSONTableColumnInfo) From {
            New JSONTableColumnInfo("Car", ReportingConstants.ColumnTypeEnum.String_, 50, "car"),
            New JSONTableColumnInfo("Best", ReportingConstants.ColumnTypeEnum.Number, 50, "best")}
        ' As Main adds them: the scoreboard sorted by car, the best sectors by time on a landscape page.
        lReport.AddTable(New JSONTableItem(lRows, lColumns, New List(Of String), 0, "asc", "Scoreboard"))
        ' The best sectors table uses the same rows, sorted on column 1 ascending: 85.000 (car 8)
        ' before 90.000 (car 7). The element is placed on a landscape page.
        lReport.AddBestSectorScoreboard(New JSONBestSectorScoreboard("Best Sectors", "bss1", New Dictionary(Of String, String), New List(Of String),
            New List(Of JSONBestSectorScoreboardTable) From {New JSONBestSectorScoreboardTable(lRows, lColumns, 1, "asc")}) With {.PageOrientation = ReportingGlobals.PageOrientation.Landscape})
        lReport.WriteHTML("Tables Report", "r2", Nothing, "", New String() {}, ReportTrackingData.eReportSource.QuickReport, "c2")

        ' The tables are checked in the DOM after the page's scripts have run, where their rows
        ' appear as tr/td elements.
        Dim lDom As String = RenderedDom(Path.Combine(myReportFolder, "Tables Report.html"))
        ' [^>]* lets each header cell carry any attributes the page adds, so only the text and
        ' order of the header is fixed.
        Dim lTable As String = "<thead><tr><th[^>]*>Car</th><th[^>]*>Best</th></tr></thead><tbody>"
        ' Sorted on column 0, car: 7 comes before 8 although the rows were given 8 first. This is
        ' the first table matched in the DOM.
        Assert.Matches(lTable & "<tr><td>7</td><td>90.000</td></tr><tr><td>8</td><td>85.000</td></tr></tbody>", lDom)
        ' The lookahead forbids class="page" between the landscape marker and id="bss1". The best
        ' sectors table must therefore sit inside the landscape page, with its rows in time order,
        ' 85.000 first.
        Assert.Matches("class=""pageLandscape""((?!class=""page"")[\s\S])*id=""bss1""[^>]*><table[^>]*>" & lTable & "<tr><td>8</td><td>85.000</td></tr><tr><td>7</td>", lDom)
        File.Delete(Path.Combine(myReportFolder, "Tables Report.html"))
    End Sub

    <Fact>
    Public Sub AFirstReportIsWrittenOnAnAccountWithoutAReportingFolder()
        ' The reports of earlier runs are put aside for the time of the test.
        Dim lAside As String = myReportFolder & "." & Guid.NewGuid().ToString("N")
        ' The folder of earlier runs is moved, not deleted, so WriteHTML meets an account with no
        ' reporting folder and must create it itself.
        If Directory.Exists(myReportFolder) Then Directory.Move(myReportFolder, lAside)
        Try
            ' Call lets the statement start with New. The report has no tables or charts, so only
            ' the missing folder is exercised.
            Call New Report("First Report", New ServerCarProfileManager(1)).WriteHTML("First Report", "r3", Nothing, "", New String() {}, ReportTrackingData.eReportSource.QuickReport, "c3")
            Assert.True(File.Exists(Path.Combine(myReportFolder, "First Report.html")))
        Finally
            ' Runs even when the assert fails. It removes the folder this test created, then
            ' restores the one moved aside; the order matters because Move fails onto an existing
            ' folder.
            If Directory.Exists(myReportFolder) Then Directory.Delete(myReportFolder, True)
            If Directory.Exists(lAside) Then Directory.Move(lAside, myReportFolder)
        End Try
    End Sub

End Class
