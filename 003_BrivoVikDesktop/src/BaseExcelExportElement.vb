''' <summary>
''' the base class for elements that will be used within the export process
''' </summary>
Public MustInherit Class BaseExcelExportElement
    ''' <summary>
    ''' The path to the workbook
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property WorkbookPath() As String

    ''' <summary>
    ''' The product code of the control that this cell should update its value on
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SourceControlID() As Guid

    ''' <summary>
    ''' This flag is copied from each derived constructor's aRetryWriteOnFail argument.
    ''' </summary>
    Public Property RetryWriteOnFail() As Boolean

End Class

''' <summary>
''' An base export element that has an actual position inside of a spreadsheet
''' </summary>
''' <remarks></remarks>
Public MustInherit Class BaseExcelExportElementToWrite
    Inherits BaseExcelExportElement

    ''' <summary>
    ''' The name of the worksheet the value will be inserted into
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WorksheetName() As String

    ''' <summary>
    ''' the column that the value will go in
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Column() As Integer

    ''' <summary>
    ''' the row that the value should be inserted into
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Row() As Integer

    ''' <summary>
    ''' The argument order is row before column, the reverse of the property order above. Swapping
    ''' aRow and aCol at a call site still compiles because both are Integer. No range check is
    ''' made, so zero or negative positions are stored as given.
    ''' </summary>
    Public Sub New(aWorkbookPath As String, aRow As Integer, aCol As Integer, aWSName As String, aSourceControlID As Guid, ByVal aRetryWriteOnFail As Boolean)

        WorkbookPath = aWorkbookPath
        Row = aRow
        Column = aCol
        WorksheetName = aWSName

        'the source control is just used to easily find this cell in the array so we can remove it if the control is disposed.
        SourceControlID = aSourceControlID

        RetryWriteOnFail = aRetryWriteOnFail

    End Sub

End Class
