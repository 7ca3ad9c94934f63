Imports DevComponents.DotNetBar

''' <summary>
''' Ribbon bar with the export buttons of a scoreboard: each asks for a file path, named after the
''' worksheet at the time of the click, and hands it to the scoreboard's CSV or Excel export.
''' </summary>
Public Class CsvExportController

    Public Delegate Sub ExportDelegate(aFilePath As String)

    Private myExportCsvDelegate As ExportDelegate
    Private myExportExcelDelegate As ExportDelegate
    Private myGetNameFunction As Func(Of String)

    Public WithEvents rbn_1 As New RibbonBar()
    Private WithEvents btn_ExportCsv As New ButtonItem()
    Private WithEvents btn_ExportExcel As New ButtonItem()

    ''' <summary>
    ''' When True, the save dialog asks before it overwrites an existing file.
    ''' </summary>
    Public Property CheckFile As Boolean = True

    Public Sub New(aExportCsv As ExportDelegate, aExportExcel As ExportDelegate, aGetName As Func(Of String))
        myExportCsvDelegate = aExportCsv
        myExportExcelDelegate = aExportExcel
        myGetNameFunction = aGetName

        btn_ExportCsv.Name = "btn_ExportCsv"
        btn_ExportCsv.Text = "CSV"
        btn_ExportCsv.ImagePosition = eImagePosition.Top
        btn_ExportExcel.Name = "btn_ExportExcel"
        btn_ExportExcel.Text = "Excel"
        btn_ExportExcel.ImagePosition = eImagePosition.Top
        rbn_1.Name = "rbn_1"
        rbn_1.Text = "Export"
        rbn_1.Items.AddRange(New BaseItem() {btn_ExportCsv, btn_ExportExcel})
    End Sub

    Private Sub btn_ExportCsv_Click(sender As Object, e As EventArgs) Handles btn_ExportCsv.Click
        Export(myExportCsvDelegate, "CSV files (*.csv)|*.csv", "csv")
    End Sub

    Private Sub btn_ExportExcel_Click(sender As Object, e As EventArgs) Handles btn_ExportExcel.Click
        Export(myExportExcelDelegate, "Excel files (*.xlsx)|*.xlsx", "xlsx")
    End Sub

    Private Sub Export(aExport As ExportDelegate, aFilter As String, aExtension As String)
        Using aDialog As New System.Windows.Forms.SaveFileDialog()
            aDialog.Filter = aFilter
            aDialog.DefaultExt = aExtension
            aDialog.FileName = myGetNameFunction()
            aDialog.OverwritePrompt = CheckFile
            If aDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                aExport(aDialog.FileName)
            End If
        End Using
    End Sub

End Class
