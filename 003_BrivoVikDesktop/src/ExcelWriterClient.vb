''' <summary>
''' Groups an identifier, a workbook path and an IExcelWriterClient reference in one object.
''' </summary>
Public Class ExcelWriterClient
    Public Property ID As Guid
    Public Property PathtoWorkbook As String

    Public Property Reference As IExcelWriterClient
End Class
