''' <summary>
''' Carries a two-dimensional string array as the value to write, and hands the workbook path,
''' target cell, sheet name, source control ID and retry flag to the base class.
''' </summary>
Public Class ExcelExportElementToWrite_Array
  Inherits BaseExcelExportElementToWrite


  Public Sub New(aWorkbookPath As String, aRow As Integer, aCol As Integer, aWSName As String, aValue As String(,), aSourceControlID As System.Guid, aRetryWriteOnFail As Boolean)
    MyBase.New(aWorkbookPath, aRow, aCol, aWSName, aSourceControlID, aRetryWriteOnFail)
    Me.Value = aValue
  End Sub

  Public Property Value As String(,)

End Class
