''' <summary>
''' an export element to a cell in a spreadsheet
''' </summary>
''' <remarks></remarks>
Public Class ExcelExportElementToWrite
    Inherits BaseExcelExportElementToWrite

    ''' <summary>
    ''' The value that will be inserted into the spreadsheet
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Value() As String

    ''' <summary>
    ''' a VBA function to call when the value has been entered
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property VBAFunctionToCallAfterCellWrite() As Object

    ''' <summary>
    ''' the parameter name (if any) that should be passed to the listed VBA function when it is called
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParameterName() As String

    ''' <summary>
    ''' The base constructor runs first, so the workbook, row, column, sheet, source and retry
    ''' fields are set before Value. The function name arrives as a String but is stored in an
    ''' Object property. Value always stays text here.
    ''' </summary>
    Public Sub New(aWorkbookPath As String, aRow As Integer, aCol As Integer, aWSName As String, aValue As String, aSourceControlID As Guid, ByVal aRetryWriteOnFail As Boolean, aVBAFunctionToCallAfterCellWrite As String, aParameterName As String)
        MyBase.New(aWorkbookPath, aRow, aCol, aWSName, aSourceControlID, aRetryWriteOnFail)

        Me.Value = aValue
        Me.VBAFunctionToCallAfterCellWrite = aVBAFunctionToCallAfterCellWrite
        Me.ParameterName = aParameterName

    End Sub

End Class
