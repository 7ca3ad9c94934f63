Imports System.Threading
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

    Private Class ExportClient
        Implements IExcelWriterClient

        Public ClosedErrors As Integer

        Public Sub HandleWorkbookClosedError(aUserAlreadyWarned As Boolean) Implements IExcelWriterClient.HandleWorkbookClosedError
            Interlocked.Increment(ClosedErrors)
        End Sub
    End Class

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
        Dim myUntil As DateTime = DateTime.Now.AddSeconds(15)
        While DateTime.Now < myUntil
            If aCondition() Then Return True
            Thread.Sleep(200)
        End While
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
            Assert.True(LiveExcelExportWriter.Instance.RegisterClient(New ExportClient, myID, myPath, False, False, ""))

            ' Lap times of car 7 go down column B from row 2, one row per lap.
            Dim myLapTime As New ExcelExportProfileParameter With {.ItemID = "7", .ParameterName = "LapTime", .WorksheetName = "Live", .InitialOffsetRow = 2, .InitialOffsetColumn = 2}
            myLapTime.ListOfRules.Add(New ParameterExportRule)
            myLapTime.WriteValueToWorksheet(1, 1, 1, "83.457", myPath, myID, "", False, "", "LapTime")
            myLapTime.WriteValueToWorksheet(3, 1, 3, "84.012", myPath, myID, "", False, "", "LapTime")

            Assert.True(WaitFor(Function() CellText(myPath, "Live", 4, 2) = "84.012"))

            ' The user saves and closes the workbook.
            Excel.Workbooks.FindOpen(myPath).Close(True)
            LiveExcelExportWriter.Instance.AddControlToQuit(myID)

            Using myBook As New XLWorkbook(myPath)
                Dim mySheet As IXLWorksheet = myBook.Worksheet("Live")
                Assert.Equal("83.457", mySheet.Cell(2, 2).GetFormattedString())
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
    Public Sub ClientsAreToldWhenTheUserClosesTheWorkbookAndItsValuesAreDropped()
        Dim myPath As String = NewWorkbookFile("Live")
        Dim myID As Guid = Guid.NewGuid()
        Dim myClient As New ExportClient
        Try
            Assert.True(LiveExcelExportWriter.Instance.RegisterClient(myClient, myID, myPath, False, False, ""))
            Excel.Workbooks.FindOpen(myPath).Close(False)

            LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite(myPath, 2, 2, "Live", "83.457", myID, True, "", "LapTime"))

            Assert.True(WaitFor(Function() myClient.ClosedErrors > 0))
            LiveExcelExportWriter.Instance.AddControlToQuit(myID)
            Using myBook As New XLWorkbook(myPath)
                Assert.True(myBook.Worksheet("Live").Cell(2, 2).IsEmpty())
            End Using
        Finally
            File.Delete(myPath)
        End Try
    End Sub

End Class
