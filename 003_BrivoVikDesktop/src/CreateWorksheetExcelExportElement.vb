''' <summary>
''' An export element that simply creates a new worksheet in the workbook
''' </summary>
''' <remarks></remarks>
Public Class CreateWorksheetExcelExportElement
    Inherits BaseExcelExportElement

    ''' <summary>
    ''' The name of the new worksheet in the workbook
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NewWorksheetName() As String

    ''' <summary>
    ''' Each of \ / * [ ] : ? becomes a space, so "Lap 1/2" becomes "Lap 1 2". The length is not
    ''' checked, and a null name makes Regex.Replace throw.
    ''' </summary>
    Public Sub New(aWorkbookPath As String, aNewWSName As String, aSourceControlID As Guid, ByVal aRetryWriteOnFail As Boolean)

        WorkbookPath = aWorkbookPath

        'replace the worksheet name with a scrubbed version so it doesn't contain any invalid characters
        NewWorksheetName = System.Text.RegularExpressions.Regex.Replace(aNewWSName, "[\\/*\[\]:?]", " ")

        'the source control is just used to easily find this cell in the array so we can remove it if the control is disposed.
        SourceControlID = aSourceControlID
        RetryWriteOnFail = aRetryWriteOnFail

    End Sub

End Class
