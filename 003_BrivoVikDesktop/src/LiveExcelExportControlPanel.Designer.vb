<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LiveExcelExportControlPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        dgv_ParameterList = New DevComponents.DotNetBar.Controls.DataGridViewX()
        btn_SelectWorkbook = New DevComponents.DotNetBar.ButtonX()
        LabelX1 = New DevComponents.DotNetBar.LabelX()
        tb_WorkbookPath = New DevComponents.DotNetBar.Controls.TextBoxX()
        btn_StartExport = New DevComponents.DotNetBar.ButtonX()
        btn_StopExport = New DevComponents.DotNetBar.ButtonX()
        btn_AddParameter = New DevComponents.DotNetBar.ButtonX()
        btn_RemoveParameter = New DevComponents.DotNetBar.ButtonX()
        btn_ExportSettings = New DevComponents.DotNetBar.ButtonX()
        btn_ImportSettings = New DevComponents.DotNetBar.ButtonX()
        dgv_ParameterRules = New DevComponents.DotNetBar.Controls.DataGridViewX()
        btn_AddRule = New DevComponents.DotNetBar.ButtonX()
        btn_RemoveSelectedRule = New DevComponents.DotNetBar.ButtonX()
        Panel2 = New Panel()
        Panel3 = New Panel()
        CType(dgv_ParameterList, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgv_ParameterRules, ComponentModel.ISupportInitialize).BeginInit()
        Panel2.SuspendLayout()
        Panel3.SuspendLayout()
        SuspendLayout()
        ' 
        ' dgv_ParameterList
        ' 
        dgv_ParameterList.Anchor = AnchorStyles.Top
        dgv_ParameterList.BackgroundColor = Color.White
        dgv_ParameterList.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = SystemColors.Window
        DataGridViewCellStyle1.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle1.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = DataGridViewTriState.False
        dgv_ParameterList.DefaultCellStyle = DataGridViewCellStyle1
        dgv_ParameterList.GridColor = Color.FromArgb(CByte(208), CByte(215), CByte(229))
        dgv_ParameterList.Location = New Point(90, 47)
        dgv_ParameterList.Name = "dgv_ParameterList"
        dgv_ParameterList.Size = New Size(370, 180)
        dgv_ParameterList.TabIndex = 26
        ' 
        ' btn_SelectWorkbook
        ' 
        btn_SelectWorkbook.AccessibleRole = AccessibleRole.PushButton
        btn_SelectWorkbook.Anchor = AnchorStyles.Top
        btn_SelectWorkbook.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_SelectWorkbook.Location = New Point(610, 13)
        btn_SelectWorkbook.Name = "btn_SelectWorkbook"
        btn_SelectWorkbook.Size = New Size(24, 20)
        btn_SelectWorkbook.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_SelectWorkbook.TabIndex = 25
        btn_SelectWorkbook.Text = "..."
        ' 
        ' LabelX1
        ' 
        LabelX1.Anchor = AnchorStyles.Top
        LabelX1.AutoSize = True
        LabelX1.BackColor = Color.Transparent
        LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        LabelX1.Location = New Point(205, 14)
        LabelX1.Name = "LabelX1"
        LabelX1.Size = New Size(82, 15)
        LabelX1.TabIndex = 24
        LabelX1.Text = "Excel Workbook"
        ' 
        ' tb_WorkbookPath
        ' 
        tb_WorkbookPath.Anchor = AnchorStyles.Top
        tb_WorkbookPath.BackColor = Color.White
        ' 
        ' 
        ' 
        tb_WorkbookPath.Border.Class = "TextBoxBorder"
        tb_WorkbookPath.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        tb_WorkbookPath.ButtonCustom.Tooltip = ""
        tb_WorkbookPath.ButtonCustom2.Tooltip = ""
        tb_WorkbookPath.DisabledBackColor = Color.White
        tb_WorkbookPath.ForeColor = Color.Black
        tb_WorkbookPath.Location = New Point(293, 13)
        tb_WorkbookPath.Name = "tb_WorkbookPath"
        tb_WorkbookPath.Size = New Size(311, 20)
        tb_WorkbookPath.TabIndex = 23
        ' 
        ' btn_StartExport
        ' 
        btn_StartExport.AccessibleRole = AccessibleRole.PushButton
        btn_StartExport.Anchor = AnchorStyles.Top
        btn_StartExport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_StartExport.Location = New Point(63, 57)
        btn_StartExport.Name = "btn_StartExport"
        btn_StartExport.Size = New Size(119, 45)
        btn_StartExport.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_StartExport.TabIndex = 22
        btn_StartExport.Text = "Start Export"
        ' 
        ' btn_StopExport
        ' 
        btn_StopExport.AccessibleRole = AccessibleRole.PushButton
        btn_StopExport.Anchor = AnchorStyles.Top
        btn_StopExport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_StopExport.Location = New Point(188, 57)
        btn_StopExport.Name = "btn_StopExport"
        btn_StopExport.Size = New Size(119, 45)
        btn_StopExport.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_StopExport.TabIndex = 36
        btn_StopExport.Text = "Stop Export"
        ' 
        ' btn_AddParameter
        ' 
        btn_AddParameter.AccessibleRole = AccessibleRole.PushButton
        btn_AddParameter.Anchor = AnchorStyles.Top
        btn_AddParameter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_AddParameter.Location = New Point(63, 6)
        btn_AddParameter.Name = "btn_AddParameter"
        btn_AddParameter.Size = New Size(119, 45)
        btn_AddParameter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_AddParameter.TabIndex = 37
        btn_AddParameter.Text = "Add Parameter"
        ' 
        ' btn_RemoveParameter
        ' 
        btn_RemoveParameter.AccessibleRole = AccessibleRole.PushButton
        btn_RemoveParameter.Anchor = AnchorStyles.Top
        btn_RemoveParameter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_RemoveParameter.Location = New Point(188, 6)
        btn_RemoveParameter.Name = "btn_RemoveParameter"
        btn_RemoveParameter.Size = New Size(119, 45)
        btn_RemoveParameter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_RemoveParameter.TabIndex = 38
        btn_RemoveParameter.Text = "Remove Selected Parameter"
        ' 
        ' btn_ExportSettings
        ' 
        btn_ExportSettings.AccessibleRole = AccessibleRole.PushButton
        btn_ExportSettings.Anchor = AnchorStyles.Top
        btn_ExportSettings.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_ExportSettings.Location = New Point(63, 108)
        btn_ExportSettings.Name = "btn_ExportSettings"
        btn_ExportSettings.Size = New Size(119, 45)
        btn_ExportSettings.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_ExportSettings.TabIndex = 39
        btn_ExportSettings.Text = "Export Configuration " & vbCrLf & "To File"
        ' 
        ' btn_ImportSettings
        ' 
        btn_ImportSettings.AccessibleRole = AccessibleRole.PushButton
        btn_ImportSettings.Anchor = AnchorStyles.Top
        btn_ImportSettings.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_ImportSettings.Location = New Point(188, 108)
        btn_ImportSettings.Name = "btn_ImportSettings"
        btn_ImportSettings.Size = New Size(119, 45)
        btn_ImportSettings.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_ImportSettings.TabIndex = 40
        btn_ImportSettings.Text = "Import Configuration" & vbCrLf & "From File"
        ' 
        ' dgv_ParameterRules
        ' 
        dgv_ParameterRules.Anchor = AnchorStyles.Top
        dgv_ParameterRules.BackgroundColor = Color.White
        dgv_ParameterRules.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = SystemColors.Window
        DataGridViewCellStyle2.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DataGridViewCellStyle2.ForeColor = SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = DataGridViewTriState.False
        dgv_ParameterRules.DefaultCellStyle = DataGridViewCellStyle2
        dgv_ParameterRules.GridColor = Color.FromArgb(CByte(208), CByte(215), CByte(229))
        dgv_ParameterRules.Location = New Point(466, 47)
        dgv_ParameterRules.Name = "dgv_ParameterRules"
        dgv_ParameterRules.Size = New Size(292, 180)
        dgv_ParameterRules.TabIndex = 41
        ' 
        ' btn_AddRule
        ' 
        btn_AddRule.AccessibleRole = AccessibleRole.PushButton
        btn_AddRule.Anchor = AnchorStyles.Top
        btn_AddRule.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_AddRule.Location = New Point(24, 6)
        btn_AddRule.Name = "btn_AddRule"
        btn_AddRule.Size = New Size(119, 45)
        btn_AddRule.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_AddRule.TabIndex = 42
        btn_AddRule.Text = "Add Rule"
        ' 
        ' btn_RemoveSelectedRule
        ' 
        btn_RemoveSelectedRule.AccessibleRole = AccessibleRole.PushButton
        btn_RemoveSelectedRule.Anchor = AnchorStyles.Top
        btn_RemoveSelectedRule.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        btn_RemoveSelectedRule.Location = New Point(149, 6)
        btn_RemoveSelectedRule.Name = "btn_RemoveSelectedRule"
        btn_RemoveSelectedRule.Size = New Size(119, 45)
        btn_RemoveSelectedRule.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_RemoveSelectedRule.TabIndex = 43
        btn_RemoveSelectedRule.Text = "Remove Selected" & vbCrLf & "Rule"
        ' 
        ' Panel2
        ' 
        Panel2.Anchor = AnchorStyles.Top
        Panel2.Controls.Add(btn_AddRule)
        Panel2.Controls.Add(btn_RemoveSelectedRule)
        Panel2.Location = New Point(466, 233)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(292, 56)
        Panel2.TabIndex = 44
        ' 
        ' Panel3
        ' 
        Panel3.Anchor = AnchorStyles.Top
        Panel3.Controls.Add(btn_AddParameter)
        Panel3.Controls.Add(btn_StartExport)
        Panel3.Controls.Add(btn_StopExport)
        Panel3.Controls.Add(btn_ImportSettings)
        Panel3.Controls.Add(btn_RemoveParameter)
        Panel3.Controls.Add(btn_ExportSettings)
        Panel3.Location = New Point(90, 233)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(370, 161)
        Panel3.TabIndex = 45
        ' 
        ' LiveExcelExportControlPanel
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        AutoScroll = True
        BackColor = Color.White
        Controls.Add(Panel3)
        Controls.Add(Panel2)
        Controls.Add(dgv_ParameterRules)
        Controls.Add(dgv_ParameterList)
        Controls.Add(btn_SelectWorkbook)
        Controls.Add(LabelX1)
        Controls.Add(tb_WorkbookPath)
        Name = "LiveExcelExportControlPanel"
        Size = New Size(897, 412)
        CType(dgv_ParameterList, ComponentModel.ISupportInitialize).EndInit()
        CType(dgv_ParameterRules, ComponentModel.ISupportInitialize).EndInit()
        Panel2.ResumeLayout(False)
        Panel3.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents dgv_ParameterList As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents btn_SelectWorkbook As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_WorkbookPath As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btn_StartExport As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_StopExport As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_AddParameter As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_RemoveParameter As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_ExportSettings As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_ImportSettings As DevComponents.DotNetBar.ButtonX
    Friend WithEvents dgv_ParameterRules As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents btn_AddRule As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_RemoveSelectedRule As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
End Class
