''' <summary>
''' An export element that will cause the VBA method to copy a hidden template worksheet into the main workbook
''' </summary>
''' <remarks></remarks>
Public Class CopyWorksheetExcelExportElement
    Inherits BaseExcelExportElement

    ''' <summary>
    ''' The name of the new worksheet in the workbook
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NewWorksheetName() As String

    ''' <summary>
    ''' The name of the template sheet that should be copied
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TemplateWorksheetName() As String

    ''' <summary>
    ''' The name of the VBA function that should be called after this element is processed, so the custom code can run after
    ''' THIS is complete!
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property VBAFunctionToCallAfterNewWorksheet() As String

    ''' <summary>
    ''' The argument order differs from CreateWorksheetExcelExportElement: the retry flag comes
    ''' before the template and function names. Only the new sheet name is scrubbed, with the same
    ''' character set.
    ''' </summary>
    Public Sub New(aWorkbookPath As String, aNewWSName As String, aSourceControlID As Guid, ByVal aRetryWriteOnFail As Boolean, aTemplateWorksheetName As String, aVBAFunctionToCallAfterNewWorksheet As String)

        WorkbookPath = aWorkbookPath

        'replace the worksheet name with a scrubbed version so it doesn't contain any invalid characters
        NewWorksheetName = System.Text.RegularExpressions.Regex.Replace(aNewWSName, "[\\/*\[\]:?]", " ")

        'the source control is just used to easily find this cell in the array so we can remove it if the control is disposed.
        SourceControlID = aSourceControlID
        RetryWriteOnFail = aRetryWriteOnFail


        ' The template sheet name and the VBA function name are stored exactly as passed, with no
        ' character replacement.
        TemplateWorksheetName = aTemplateWorksheetName
        VBAFunctionToCallAfterNewWorksheet = aVBAFunctionToCallAfterNewWorksheet

    End Sub

End Class
