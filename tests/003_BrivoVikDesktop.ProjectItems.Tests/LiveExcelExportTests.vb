Imports System.Threading
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop
Imports ClosedXML.Excel
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

' The classes build WinForms controls, whose drawing under Mono (libgdiplus) does not stand several
' threads at once: they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The live Excel export: a profile's parameters place a session's live values in the cells they map,
''' the shared writer puts them into the open workbook (Excel's stand-in), and the file that the user
''' saves holds them.
''' </summary>
Public Class LiveExcelExportTests

    ''' <summary>
    ''' Counts the writer's workbook-closed callbacks. The count is raised on the writer's side and
    ''' read by the test through WaitFor, so it is raised with Interlocked.
    ''' </summary>
    Private Class ExportClient
        Implements IExcelWriterClient

        ''' <summary>
        ''' A public field, so that Interlocked.Increment can take it by reference.
        ''' </summary>
        Public ClosedErrors As Integer

        Public Sub HandleWorkbookClosedError(aUserAlreadyWarned As Boolean) Implements IExcelWriterClient.HandleWorkbookClosedError
            Interlocked.Increment(ClosedErrors)
        End Sub
    End Class

    ''' <summary>Notes what a profile hands the writer.</summary>
    Private Class RecordingWriter
        Implements ILiveExcelExportWriter

        ''' <summary>
        ''' Nothing is written anywhere; the tests check what a profile handed over.
        ''' </summary>
        Public ReadOnly Elements As New List(Of BaseExcelExportElement)

        Public Sub AddElementToWrite(anElement As BaseExcelExportElement) Implements ILiveExcelExportWriter.AddElementToWrite
            Elements.Add(anElement)
        End Sub

        Public Function RegisterClient(aSender As IExcelWriterClient, aSenderID As Guid, aWorkbookPath As String, aNotifyUserOfError As Boolean, AutoWorksheetEnabled As Boolean, TemplateWorksheetName As String) As Boolean Implements ILiveExcelExportWriter.RegisterClient
            Return True
        End Function

        ''' <summary>
        ''' Quitting and stopping do nothing here, so the recorded elements stay in place for the
        ''' assertions.
        ''' </summary>
        Public Sub AddControlToQuit(aSourceControlID As Guid) Implements ILiveExcelExportWriter.AddControlToQuit
        End Sub

        Public Sub StopProcessing() Implements ILiveExcelExportWriter.StopProcessing
        End Sub
    End Class

    ''' <summary>
    ''' Makes a new, uniquely named .xlsx in the temp folder with the given sheets and returns its
    ''' path; each test deletes it in its Finally block.
    ''' </summary>
    Private Shared Function NewWorkbookFile(ParamArray sheetNames As String()) As String
        Dim myPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Using myBook As New XLWorkbook()
            For Each mySheetName As String In sheetNames
                myBook.Worksheets.Add(mySheetName)
            Next
            myBook.SaveAs(myPath)
        End Using
        Return myPath
    End Function

    ''' <summary>Waits for the writer thread (one pass every 2 s) until the condition holds.</summary>
    Private Shared Function WaitFor(aCondition As Func(Of Boolean)) As Boolean
        ' With one writer pass every 2 s, the 15 s limit leaves room for several passes.
        Dim myUntil As DateTime = DateTime.Now.AddSeconds(15)
        While DateTime.Now < myUntil
            If aCondition() Then Return True
            Thread.Sleep(200)
        End While
        ' A last check after the limit, so a condition that came true during the final sleep still
        ' counts.
        Return aCondition()
    End Function

    Private Shared Function CellText(aPath As String, aSheet As String, aRow As Integer, aColumn As Integer) As String
        Dim myWb As Excel.Workbook = Excel.Workbooks.FindOpen(aPath)
        If myWb Is Nothing Then Return Nothing
        Return Convert.ToString(myWb.Worksheets(aSheet).Cells.Item(aRow, aColumn).Value)
    End Function

    <Fact>
    Public Sub LiveLapValuesLandInTheCellsTheProfileMapsAndAreSavedInTheWorkbook()
        Dim myPath As String = NewWorkbookFile("Live")
        Dim myID As Guid = Guid.NewGuid()
        Try
            ' Registration opens the workbook, and the FindOpen calls below rely on that; the
            ' client is not to be warned and no worksheet is made automatically.
            Assert.True(LiveExcelExportWriter.Instance.RegisterClient(New ExportClient, myID, myPath, False, False, ""))

            ' Lap times of car 7 go down column B from row 2, one row per lap.
            Dim myLapTime As New ExcelExportProfileParameter With {.ItemID = "7", .ParameterName = "LapTime", .WorksheetName = "Live", .InitialOffsetRow = 2, .InitialOffsetColumn = 2}
            myLapTime.ListOfRules.Add(New ParameterExportRule)
            ' One row per lap from row 2 puts lap n in row n + 1: lap 1 goes to row 2 and lap 3 to
            ' row 4.
            myLapTime.WriteValueToWorksheet(1, 1, 1, "83.457", myPath, myID, "", False, "", "LapTime")
            myLapTime.WriteValueToWorksheet(3, 1, 3, "84.012", myPath, myID, "", False, "", "LapTime")

            ' Waits for the later of the two writes.
            Assert.True(WaitFor(Function() CellText(myPath, "Live", 4, 2) = "84.012"))

            ' The user saves and closes the workbook.
            Excel.Workbooks.FindOpen(myPath).Close(True)
            ' The client is removed only after the workbook is closed.
            LiveExcelExportWriter.Instance.AddControlToQuit(myID)

            ' Reads the saved file with ClosedXML, so this checks what was kept and not the open
            ' workbook.
            Using myBook As New XLWorkbook(myPath)
                Dim mySheet As IXLWorksheet = myBook.Worksheet("Live")
                Assert.Equal("83.457", mySheet.Cell(2, 2).GetFormattedString())
                ' Lap 2 was never written, so row 3 stays empty: the row follows the lap number,
                ' not the count of writes.
                Assert.Equal("", mySheet.Cell(3, 2).GetFormattedString())
                Assert.Equal("84.012", mySheet.Cell(4, 2).GetFormattedString())
            End Using
        Finally
            Dim myOpen As Excel.Workbook = Excel.Workbooks.FindOpen(myPath)
            If myOpen IsNot Nothing Then myOpen.Close(False)
            File.Delete(myPath)
        End Try
    End Sub

    <Fact>
    Public Sub AnOldParameterMovesOneIncrementPerLapInItsDirection()
        ' Older files hold one direction (0 vertical, 1 horizontal) and an increment.
        For Each myOld In {(ExcelExportParameter.eDataEntryDirection.Vertical, 0), (ExcelExportParameter.eDataEntryDirection.Horizontal, 1)}
            Dim myDoc As New Xml.XmlDocument()
            myDoc.LoadXml($"<ExcelExportParameter><DataEntryDirection>{myOld.Item2}</DataEntryDirection><Increment>2</Increment></ExcelExportParameter>")
            Dim myParameter As New ExcelExportParameter()
            ' Loading must turn the old direction and increment into exactly one rule; Single
            ' fails on none or on several.
            myParameter.LoadFromXML(myDoc.DocumentElement)

            Dim myRule As ParameterExportRule = myParameter.ListOfRules.Single()
            Assert.Equal(myOld.Item1, myRule.DataEntryDirection)
            Assert.Equal(ExcelExportParameter.eIncrementMode.LapNumber, myRule.IncrementMode)
            ' The stored increment of 2 becomes the rule's scale.
            Assert.Equal(2, myRule.IncrementScale)
        Next
    End Sub

    <Fact>
    Public Sub ClientsAreToldWhenTheUserClosesTheWorkbookAndItsValuesAreDropped()
        Dim myPath As String = NewWorkbookFile("Live")
        Dim myID As Guid = Guid.NewGuid()
        Dim myClient As New ExportClient
        Try
            Assert.True(LiveExcelExportWriter.Instance.RegisterClient(myClient, myID, myPath, False, False, ""))
            ' The workbook is closed, unsaved, before anything is written.
            Excel.Workbooks.FindOpen(myPath).Close(False)

            ' This element, for the client registered under myID, now targets a closed workbook.
            LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite(myPath, 2, 2, "Live", "83.457", myID, True, "", "LapTime"))

            Assert.True(WaitFor(Function() myClient.ClosedErrors > 0))
            LiveExcelExportWriter.Instance.AddControlToQuit(myID)
            Using myBook As New XLWorkbook(myPath)
                ' The value was dropped: cell B2 of the file is empty.
                Assert.True(myBook.Worksheet("Live").Cell(2, 2).IsEmpty())
            End Using
        Finally
            File.Delete(myPath)
        End Try
    End Sub

    <Fact>
    Public Sub ProfileWritesARunningSessionsLapValuesIntoTheCellsItMaps()
        ' The program's start sets up the user options that the profile's editor reads.
        UserOptions.Initialize(UserOptions.UserOptionsMode.Local)
        Dim myPath As String = NewWorkbookFile("Live")
        Dim myProfile As New LiveExcelExportProfile(Nothing)
        Try
            myProfile.WorkbookPath = myPath
            ' Car 7's lap time in column B and its driver in column C, one row per lap from row 2.
            For Each myMap In {("LapTime", 2), ("Driver", 3)}
                ' The column comes from the pair: the lap time goes to B (2), the driver to C (3).
                Dim myParameter As New ExcelExportProfileParameter With {.ItemID = "7", .ParameterName = myMap.Item1, .WorksheetName = "Live", .InitialOffsetRow = 2, .InitialOffsetColumn = myMap.Item2}
                myParameter.ListOfRules.Add(New ParameterExportRule)
                myProfile.ListOfExportParameters.Add(myParameter)
            Next

            ' The user starts the export from the profile's ribbon.
            Dim myStart As DevComponents.DotNetBar.ButtonItem = myProfile.GetRibbonBar().SelectMany(Function(aBar) aBar.Items.Cast(Of DevComponents.DotNetBar.BaseItem)()).OfType(Of DevComponents.DotNetBar.ButtonItem)().First(Function(anItem) anItem.Name = "btn_StartExport")
            ' The export is started through the same ribbon button the user clicks.
            myStart.PerformClick()

            ' Two laps of car 7 and one of car 8 come in from the running session.
            myProfile.ReceiveUIUpdateMessage(New LapUIUpdateMessage("7", Guid.Empty, Guid.NewGuid(), Guid.NewGuid(), 1, 83.4567, "Ann", BrivoVik.Core.Definitions.Enums.eTrackStatus.None, 83.4567, False, True, 1, 1, True, 0, False, False, 0, 1, 1))
            myProfile.ReceiveUIUpdateMessage(New LapUIUpdateMessage("8", Guid.Empty, Guid.NewGuid(), Guid.NewGuid(), 1, 85.0, "Cy", BrivoVik.Core.Definitions.Enums.eTrackStatus.None, 85.0, False, True, 1, 1, True, 0, False, False, 0, 2, 2))
            ' Lap 2 of car 7 belongs in row 3, with its driver Bo in column C.
            myProfile.ReceiveUIUpdateMessage(New LapUIUpdateMessage("7", Guid.Empty, Guid.NewGuid(), Guid.NewGuid(), 2, 84.0121, "Bo", BrivoVik.Core.Definitions.Enums.eTrackStatus.None, 167.4688, False, False, 1, 2, True, 0, False, False, 0, 1, 1))

            ' Bo in C3 is the last value expected, so the earlier ones are in the workbook as
            ' well.
            Assert.True(WaitFor(Function() CellText(myPath, "Live", 3, 3) = "Bo"))
            Excel.Workbooks.FindOpen(myPath).Close(True)
            ' The export stops after the workbook has been saved and closed.
            myProfile.StopLiveExport()

            Using myBook As New XLWorkbook(myPath)
                Dim mySheet As IXLWorksheet = myBook.Worksheet("Live")
                Assert.Equal("83.457", mySheet.Cell(2, 2).GetFormattedString())
                Assert.Equal("Ann", mySheet.Cell(2, 3).GetFormattedString())
                Assert.Equal("84.012", mySheet.Cell(3, 2).GetFormattedString())
                Assert.Equal("Bo", mySheet.Cell(3, 3).GetFormattedString())
                ' Two laps times two parameters give four cells; car 8's lap adds none.
                Assert.Equal(4, mySheet.CellsUsed().Count())
            End Using
        Finally
            Dim myOpen As Excel.Workbook = Excel.Workbooks.FindOpen(myPath)
            If myOpen IsNot Nothing Then myOpen.Close(False)
            myProfile.Dispose()
            File.Delete(myPath)
        End Try
    End Sub

    <Fact>
    Public Sub TrackGapsAndSafetyCarTimesAreNotWrittenWhileNoExportRuns()
        UserOptions.Initialize(UserOptions.UserOptionsMode.Local)
        Dim myWriter As New RecordingWriter
        ' The writer instance is shared by every test, so the real one is kept and restored in
        ' Finally.
        Dim myRealWriter As ILiveExcelExportWriter = LiveExcelExportWriter.Instance
        Dim myProfile As New LiveExcelExportProfile(Nothing)
        Try
            ' From here on, the profile hands its elements to the recorder instead of the real
            ' writer.
            LiveExcelExportWriter.Instance = myWriter
            For Each myMap In {("7", "Track Gap To Leader Ahead"), ("SC", "Safety Car Lap Time [mm:ss.ddd]")}
                Dim myParameter As New ExcelExportProfileParameter With {.ItemID = myMap.Item1, .ParameterName = myMap.Item2, .WorksheetName = "Live", .InitialOffsetRow = 2, .InitialOffsetColumn = 2}
                myParameter.ListOfRules.Add(New ParameterExportRule)
                myProfile.ListOfExportParameters.Add(myParameter)
            Next

            ' Car 7 has a lap and leads; its track gap and a safety car lap come in, and the export
            ' was never started.
            myProfile.ReceiveUIUpdateMessage(New LapUIUpdateMessage("7", Guid.Empty, Guid.NewGuid(), Guid.NewGuid(), 1, 83.4567, "Ann", BrivoVik.Core.Definitions.Enums.eTrackStatus.None, 83.4567, False, True, 1, 1, True, 0, False, False, 0, 1, 1))
            ' Car 7 is made the overall leader at the lap, so a gap to the car ahead is one it
            ' could report.
            myProfile.ReceiveUIUpdateMessage(New PositionUIUpdateMessage("7", Guid.Empty, 1, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap))
            myProfile.ReceiveUIUpdateMessage(New TrackGapUIUpdateMessage("7", Guid.Empty, New List(Of BrivoVik.Core.Definitions.DataContainers.GapInformationItem), False))
            ' The safety car item "SC" matches the second parameter's item ID.
            myProfile.ReceiveUIUpdateMessage(New SafetyCarUIUpdateMessage("SC", True, 0, 0, 0, 0, 120.0, False))

            ' The export was never started, so nothing may reach the writer.
            Assert.Empty(myWriter.Elements)
        Finally
            ' Restored even when an assertion fails, so the tests that follow use the real writer
            ' again.
            LiveExcelExportWriter.Instance = myRealWriter
            myProfile.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ASessionNameExcelCannotHoldGetsOneWorksheetFromTheTemplate()
        UserOptions.Initialize(UserOptions.UserOptionsMode.Local)
        Dim myPath As String = NewWorkbookFile("Template")
        Dim myWriter As New RecordingWriter
        Dim myRealWriter As ILiveExcelExportWriter = LiveExcelExportWriter.Instance
        Dim myProfile As New LiveExcelExportProfile(Nothing)
        Try
            LiveExcelExportWriter.Instance = myWriter
            myProfile.WorkbookPath = myPath
            ' With the automatic worksheet on, a new session's sheet is made as a copy of the
            ' template sheet.
            myProfile.AutoWorksheetEnabled = True
            myProfile.TemplateWorksheetName = "Template"
            ' The export must be running for session changes to lead to sheet copies.
            myProfile.GetRibbonBar().SelectMany(Function(aBar) aBar.Items.Cast(Of DevComponents.DotNetBar.BaseItem)()).OfType(Of DevComponents.DotNetBar.ButtonItem)().First(Function(anItem) anItem.Name = "btn_StartExport").PerformClick()

            ' The session's status comes again and again under a name with a colon.
            For i As Integer = 1 To 3
                ' The same session name arrives three times, and the name holds a colon, which
                ' Excel does not allow in a sheet name.
                myProfile.ReceiveUIUpdateMessage(New SessionStatusUIUpdateMessage With {.UserAppliedSessionName = "FP1: Run"})
            Next

            ' Exactly one copy is expected, so the repeats add none, and its name has the colon
            ' changed to a space: "FP1: Run" becomes "FP1  Run".
            Assert.Equal({"FP1  Run"}, myWriter.Elements.OfType(Of CopyWorksheetExcelExportElement)().Select(Function(x) x.NewWorksheetName))
        Finally
            LiveExcelExportWriter.Instance = myRealWriter
            myProfile.Dispose()
            File.Delete(myPath)
        End Try
    End Sub

End Class
