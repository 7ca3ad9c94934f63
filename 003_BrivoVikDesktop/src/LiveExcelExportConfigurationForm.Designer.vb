<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LiveExcelExportConfigurationForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.tb_StartingRow = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.tb_StartingColumn = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.tb_WorksheetName = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX
        Me.tb_WorkbookName = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.btn_SelectWorkbook = New DevComponents.DotNetBar.ButtonX
        Me.btn_Ok = New DevComponents.DotNetBar.ButtonX
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 5
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 49.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.tb_StartingRow, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_StartingColumn, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_WorksheetName, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX3, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX4, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_WorkbookName, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_SelectWorkbook, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Ok, 2, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 3, 5)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.ForeColor = System.Drawing.Color.Black
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 8)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(391, 146)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'tb_StartingRow
        '
        Me.tb_StartingRow.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_StartingRow.Border.Class = "TextBoxBorder"
        Me.tb_StartingRow.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.tb_StartingRow.ButtonCustom.Tooltip = ""
        '
        '
        '
        Me.tb_StartingRow.ButtonCustom2.Tooltip = ""
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_StartingRow, 3)
        Me.tb_StartingRow.DisabledBackColor = System.Drawing.Color.White
        Me.tb_StartingRow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_StartingRow.ForeColor = System.Drawing.Color.Black
        Me.tb_StartingRow.Location = New System.Drawing.Point(103, 78)
        Me.tb_StartingRow.Name = "tb_StartingRow"
        Me.tb_StartingRow.PreventEnterBeep = True
        Me.tb_StartingRow.Size = New System.Drawing.Size(259, 22)
        Me.tb_StartingRow.TabIndex = 18
        '
        'tb_StartingColumn
        '
        Me.tb_StartingColumn.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_StartingColumn.Border.Class = "TextBoxBorder"
        Me.tb_StartingColumn.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.tb_StartingColumn.ButtonCustom.Tooltip = ""
        '
        '
        '
        Me.tb_StartingColumn.ButtonCustom2.Tooltip = ""
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_StartingColumn, 3)
        Me.tb_StartingColumn.DisabledBackColor = System.Drawing.Color.White
        Me.tb_StartingColumn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_StartingColumn.ForeColor = System.Drawing.Color.Black
        Me.tb_StartingColumn.Location = New System.Drawing.Point(103, 53)
        Me.tb_StartingColumn.Name = "tb_StartingColumn"
        Me.tb_StartingColumn.PreventEnterBeep = True
        Me.tb_StartingColumn.Size = New System.Drawing.Size(259, 22)
        Me.tb_StartingColumn.TabIndex = 15
        '
        'tb_WorksheetName
        '
        Me.tb_WorksheetName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_WorksheetName.Border.Class = "TextBoxBorder"
        Me.tb_WorksheetName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.tb_WorksheetName.ButtonCustom.Tooltip = ""
        '
        '
        '
        Me.tb_WorksheetName.ButtonCustom2.Tooltip = ""
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_WorksheetName, 3)
        Me.tb_WorksheetName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_WorksheetName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_WorksheetName.ForeColor = System.Drawing.Color.Black
        Me.tb_WorksheetName.Location = New System.Drawing.Point(103, 28)
        Me.tb_WorksheetName.Name = "tb_WorksheetName"
        Me.tb_WorksheetName.PreventEnterBeep = True
        Me.tb_WorksheetName.Size = New System.Drawing.Size(259, 22)
        Me.tb_WorksheetName.TabIndex = 12
        '
        'LabelX1
        '
        Me.LabelX1.AutoSize = True
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(3, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(78, 17)
        Me.LabelX1.TabIndex = 5
        Me.LabelX1.Text = "Workbook path"
        '
        'LabelX3
        '
        Me.LabelX3.AutoSize = True
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Location = New System.Drawing.Point(3, 28)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(85, 17)
        Me.LabelX3.TabIndex = 7
        Me.LabelX3.Text = "Worksheet name"
        '
        'LabelX2
        '
        Me.LabelX2.AutoSize = True
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(3, 53)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(81, 17)
        Me.LabelX2.TabIndex = 6
        Me.LabelX2.Text = "Starting Column"
        '
        'LabelX4
        '
        Me.LabelX4.AutoSize = True
        '
        '
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Location = New System.Drawing.Point(3, 78)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(65, 17)
        Me.LabelX4.TabIndex = 8
        Me.LabelX4.Text = "Starting Row"
        '
        'tb_WorkbookName
        '
        Me.tb_WorkbookName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_WorkbookName.Border.Class = "TextBoxBorder"
        Me.tb_WorkbookName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.tb_WorkbookName.ButtonCustom.Tooltip = ""
        '
        '
        '
        Me.tb_WorkbookName.ButtonCustom2.Tooltip = ""
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_WorkbookName, 3)
        Me.tb_WorkbookName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_WorkbookName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_WorkbookName.ForeColor = System.Drawing.Color.Black
        Me.tb_WorkbookName.Location = New System.Drawing.Point(103, 3)
        Me.tb_WorkbookName.Name = "tb_WorkbookName"
        Me.tb_WorkbookName.PreventEnterBeep = True
        Me.tb_WorkbookName.Size = New System.Drawing.Size(259, 22)
        Me.tb_WorkbookName.TabIndex = 9
        '
        'btn_SelectWorkbook
        '
        Me.btn_SelectWorkbook.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SelectWorkbook.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_SelectWorkbook.Dock = System.Windows.Forms.DockStyle.Left
        Me.btn_SelectWorkbook.Location = New System.Drawing.Point(368, 3)
        Me.btn_SelectWorkbook.Name = "btn_SelectWorkbook"
        Me.btn_SelectWorkbook.Size = New System.Drawing.Size(19, 19)
        Me.btn_SelectWorkbook.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_SelectWorkbook.TabIndex = 19
        Me.btn_SelectWorkbook.Text = "..."
        '
        'btn_Ok
        '
        Me.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Ok.Location = New System.Drawing.Point(244, 119)
        Me.btn_Ok.Name = "btn_Ok"
        Me.btn_Ok.Size = New System.Drawing.Size(69, 23)
        Me.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Ok.TabIndex = 4
        Me.btn_Ok.Text = "OK"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.TableLayoutPanel1.SetColumnSpan(Me.btn_Cancel, 2)
        Me.btn_Cancel.Location = New System.Drawing.Point(319, 119)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(69, 23)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Cancel.TabIndex = 3
        Me.btn_Cancel.Text = "Cancel"
        '
        'LiveExcelExportConfigurationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(407, 162)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LiveExcelExportConfigurationForm"
        Me.Padding = New System.Windows.Forms.Padding(8)
        Me.Text = "Live Excel Export Configuration"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btn_Ok As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_WorkbookName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents tb_StartingRow As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents tb_StartingColumn As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents tb_WorksheetName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btn_SelectWorkbook As DevComponents.DotNetBar.ButtonX
End Class
