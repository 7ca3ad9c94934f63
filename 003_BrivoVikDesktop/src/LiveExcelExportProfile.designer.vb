<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LiveExcelExportProfile
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LiveExcelExportProfile))
        Me.dgv_ParameterRules = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.dgv_ParameterList = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.btn_SelectWorkbook = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.tb_WorkbookPath = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.rbn_1 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_StartExport = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_StopExport = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_RefreshAllData = New DevComponents.DotNetBar.ButtonItem()
        Me.rbn_2 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_AddParameter = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_RemoveParameter = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_DunplicateSelected = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_DuplicateValue = New DevComponents.DotNetBar.ButtonItem()
        Me.rbn_3 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_AddRule = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_RemoveSelectedRule = New DevComponents.DotNetBar.ButtonItem()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelX6 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.tb_TemplateName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.chb_AutoSheetEnabled = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.tb_VBANewWorksheetFunction = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tb_VBAValueWrittenFunction = New DevComponents.DotNetBar.Controls.TextBoxX()
        CType(Me.dgv_ParameterRules, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgv_ParameterList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgv_ParameterRules
        '
        Me.dgv_ParameterRules.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ParameterRules.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv_ParameterRules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv_ParameterRules.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgv_ParameterRules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv_ParameterRules.EnableHeadersVisualStyles = False
        Me.dgv_ParameterRules.GridColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.dgv_ParameterRules.Location = New System.Drawing.Point(441, 161)
        Me.dgv_ParameterRules.Name = "dgv_ParameterRules"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ParameterRules.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgv_ParameterRules.Size = New System.Drawing.Size(432, 227)
        Me.dgv_ParameterRules.TabIndex = 50
        '
        'dgv_ParameterList
        '
        Me.dgv_ParameterList.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ParameterList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgv_ParameterList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv_ParameterList.DefaultCellStyle = DataGridViewCellStyle5
        Me.dgv_ParameterList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv_ParameterList.EnableHeadersVisualStyles = False
        Me.dgv_ParameterList.GridColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.dgv_ParameterList.Location = New System.Drawing.Point(3, 161)
        Me.dgv_ParameterList.Name = "dgv_ParameterList"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ParameterList.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.dgv_ParameterList.Size = New System.Drawing.Size(432, 227)
        Me.dgv_ParameterList.TabIndex = 49
        '
        'btn_SelectWorkbook
        '
        Me.btn_SelectWorkbook.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SelectWorkbook.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_SelectWorkbook.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_SelectWorkbook.Location = New System.Drawing.Point(843, 3)
        Me.btn_SelectWorkbook.Name = "btn_SelectWorkbook"
        Me.btn_SelectWorkbook.Size = New System.Drawing.Size(24, 20)
        Me.btn_SelectWorkbook.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_SelectWorkbook.TabIndex = 48
        Me.btn_SelectWorkbook.Text = "..."
        '
        'LabelX1
        '
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX1.Location = New System.Drawing.Point(3, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(83, 20)
        Me.LabelX1.TabIndex = 47
        Me.LabelX1.Text = "Excel Workbook"
        '
        'tb_WorkbookPath
        '
        Me.tb_WorkbookPath.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_WorkbookPath.Border.Class = "TextBoxBorder"
        Me.tb_WorkbookPath.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_WorkbookPath.DisabledBackColor = System.Drawing.Color.White
        Me.tb_WorkbookPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_WorkbookPath.ForeColor = System.Drawing.Color.Black
        Me.tb_WorkbookPath.Location = New System.Drawing.Point(92, 3)
        Me.tb_WorkbookPath.Name = "tb_WorkbookPath"
        Me.tb_WorkbookPath.Size = New System.Drawing.Size(745, 20)
        Me.tb_WorkbookPath.TabIndex = 46
        '
        'rbn_1
        '
        Me.rbn_1.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.ContainerControlProcessDialogKey = True
        Me.rbn_1.DragDropSupport = True
        Me.rbn_1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_StartExport, Me.btn_StopExport, Me.btn_RefreshAllData})
        Me.rbn_1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_1.Location = New System.Drawing.Point(51, 241)
        Me.rbn_1.Name = "rbn_1"
        Me.rbn_1.Size = New System.Drawing.Size(232, 100)
        Me.rbn_1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.rbn_1.TabIndex = 3
        Me.rbn_1.Text = "Control"
        '
        '
        '
        Me.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_StartExport
        '
        Me.btn_StartExport.GlobalItem = False
        Me.btn_StartExport.Image = CType(resources.GetObject("btn_StartExport.Image"), System.Drawing.Image)
        Me.btn_StartExport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_StartExport.Name = "btn_StartExport"
        Me.btn_StartExport.SubItemsExpandWidth = 14
        Me.btn_StartExport.Text = "Start Export"
        '
        'btn_StopExport
        '
        Me.btn_StopExport.GlobalItem = False
        Me.btn_StopExport.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Stop2_Red_48
        Me.btn_StopExport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_StopExport.Name = "btn_StopExport"
        Me.btn_StopExport.SubItemsExpandWidth = 14
        Me.btn_StopExport.Text = "Stop Export"
        '
        'btn_RefreshAllData
        '
        Me.btn_RefreshAllData.GlobalItem = False
        Me.btn_RefreshAllData.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Refresh_48
        Me.btn_RefreshAllData.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_RefreshAllData.Name = "btn_RefreshAllData"
        Me.btn_RefreshAllData.SubItemsExpandWidth = 14
        Me.btn_RefreshAllData.Text = "Refresh Data"
        '
        'rbn_2
        '
        Me.rbn_2.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_2.ContainerControlProcessDialogKey = True
        Me.rbn_2.DragDropSupport = True
        Me.rbn_2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_AddParameter, Me.btn_RemoveParameter, Me.btn_DunplicateSelected, Me.btn_DuplicateValue})
        Me.rbn_2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_2.Location = New System.Drawing.Point(312, 241)
        Me.rbn_2.Name = "rbn_2"
        Me.rbn_2.Size = New System.Drawing.Size(293, 100)
        Me.rbn_2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.rbn_2.TabIndex = 4
        Me.rbn_2.Text = "Parameters"
        '
        '
        '
        Me.rbn_2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_AddParameter
        '
        Me.btn_AddParameter.GlobalItem = False
        Me.btn_AddParameter.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Add_48
        Me.btn_AddParameter.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_AddParameter.Name = "btn_AddParameter"
        Me.btn_AddParameter.SubItemsExpandWidth = 14
        Me.btn_AddParameter.Text = "Add Parameter"
        '
        'btn_RemoveParameter
        '
        Me.btn_RemoveParameter.GlobalItem = False
        Me.btn_RemoveParameter.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Delete_48
        Me.btn_RemoveParameter.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_RemoveParameter.Name = "btn_RemoveParameter"
        Me.btn_RemoveParameter.SubItemsExpandWidth = 14
        Me.btn_RemoveParameter.Text = "Delete Parameter"
        '
        'btn_DunplicateSelected
        '
        Me.btn_DunplicateSelected.GlobalItem = False
        Me.btn_DunplicateSelected.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Copy_48
        Me.btn_DunplicateSelected.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_DunplicateSelected.Name = "btn_DunplicateSelected"
        Me.btn_DunplicateSelected.SubItemsExpandWidth = 14
        Me.btn_DunplicateSelected.Text = "Duplicate Parameter"
        '
        'btn_DuplicateValue
        '
        Me.btn_DuplicateValue.GlobalItem = False
        Me.btn_DuplicateValue.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Copy_48
        Me.btn_DuplicateValue.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_DuplicateValue.Name = "btn_DuplicateValue"
        Me.btn_DuplicateValue.SubItemsExpandWidth = 14
        Me.btn_DuplicateValue.Text = "Duplicate" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Value"
        '
        'rbn_3
        '
        Me.rbn_3.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_3.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_3.ContainerControlProcessDialogKey = True
        Me.rbn_3.DragDropSupport = True
        Me.rbn_3.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_AddRule, Me.btn_RemoveSelectedRule})
        Me.rbn_3.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_3.Location = New System.Drawing.Point(624, 241)
        Me.rbn_3.Name = "rbn_3"
        Me.rbn_3.Size = New System.Drawing.Size(161, 100)
        Me.rbn_3.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.rbn_3.TabIndex = 5
        Me.rbn_3.Text = "Rules"
        '
        '
        '
        Me.rbn_3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_3.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_AddRule
        '
        Me.btn_AddRule.GlobalItem = False
        Me.btn_AddRule.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Add_48
        Me.btn_AddRule.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_AddRule.Name = "btn_AddRule"
        Me.btn_AddRule.SubItemsExpandWidth = 14
        Me.btn_AddRule.Text = "Add Rule"
        '
        'btn_RemoveSelectedRule
        '
        Me.btn_RemoveSelectedRule.GlobalItem = False
        Me.btn_RemoveSelectedRule.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Delete_48
        Me.btn_RemoveSelectedRule.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_RemoveSelectedRule.Name = "btn_RemoveSelectedRule"
        Me.btn_RemoveSelectedRule.SubItemsExpandWidth = 14
        Me.btn_RemoveSelectedRule.Text = "Delete Rule"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX3, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.dgv_ParameterList, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.dgv_ParameterRules, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel3, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 96.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(876, 391)
        Me.TableLayoutPanel1.TabIndex = 51
        '
        'LabelX3
        '
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX3.Location = New System.Drawing.Point(441, 131)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(432, 24)
        Me.LabelX3.TabIndex = 53
        Me.LabelX3.Text = "Rules:"
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 3
        Me.TableLayoutPanel1.SetColumnSpan(Me.TableLayoutPanel2, 2)
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 89.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.btn_SelectWorkbook, 2, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelX1, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.tb_WorkbookPath, 1, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(870, 26)
        Me.TableLayoutPanel2.TabIndex = 51
        '
        'LabelX2
        '
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX2.Location = New System.Drawing.Point(3, 131)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(432, 24)
        Me.LabelX2.TabIndex = 52
        Me.LabelX2.Text = "Parameters:"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 3
        Me.TableLayoutPanel1.SetColumnSpan(Me.TableLayoutPanel3, 2)
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 250.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 87.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.LabelX6, 0, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelX5, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.tb_TemplateName, 2, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.LabelX4, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.chb_AutoSheetEnabled, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.tb_VBANewWorksheetFunction, 2, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.tb_VBAValueWrittenFunction, 2, 2)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 35)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 3
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.34!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(870, 90)
        Me.TableLayoutPanel3.TabIndex = 54
        '
        'LabelX6
        '
        Me.LabelX6.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel3.SetColumnSpan(Me.LabelX6, 2)
        Me.LabelX6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX6.Location = New System.Drawing.Point(3, 61)
        Me.LabelX6.Name = "LabelX6"
        Me.LabelX6.Size = New System.Drawing.Size(331, 26)
        Me.LabelX6.TabIndex = 52
        Me.LabelX6.Text = "VBA Function Name (called after a value is written to the excel file)"
        Me.LabelX6.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'LabelX5
        '
        Me.LabelX5.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel3.SetColumnSpan(Me.LabelX5, 2)
        Me.LabelX5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX5.Location = New System.Drawing.Point(3, 32)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(331, 23)
        Me.LabelX5.TabIndex = 50
        Me.LabelX5.Text = "VBA Function Name (called after new worksheet is created)"
        Me.LabelX5.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'tb_TemplateName
        '
        Me.tb_TemplateName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_TemplateName.Border.Class = "TextBoxBorder"
        Me.tb_TemplateName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_TemplateName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_TemplateName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_TemplateName.ForeColor = System.Drawing.Color.Black
        Me.tb_TemplateName.Location = New System.Drawing.Point(340, 5)
        Me.tb_TemplateName.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.tb_TemplateName.Name = "tb_TemplateName"
        Me.tb_TemplateName.Size = New System.Drawing.Size(527, 20)
        Me.tb_TemplateName.TabIndex = 49
        '
        'LabelX4
        '
        Me.LabelX4.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX4.Location = New System.Drawing.Point(253, 3)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(81, 23)
        Me.LabelX4.TabIndex = 48
        Me.LabelX4.Text = "Template Name"
        '
        'chb_AutoSheetEnabled
        '
        '
        '
        '
        Me.chb_AutoSheetEnabled.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_AutoSheetEnabled.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chb_AutoSheetEnabled.Location = New System.Drawing.Point(3, 3)
        Me.chb_AutoSheetEnabled.Name = "chb_AutoSheetEnabled"
        Me.chb_AutoSheetEnabled.Size = New System.Drawing.Size(244, 23)
        Me.chb_AutoSheetEnabled.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.chb_AutoSheetEnabled.TabIndex = 0
        Me.chb_AutoSheetEnabled.Text = "Auto Worksheet Enabled"
        '
        'tb_VBANewWorksheetFunction
        '
        Me.tb_VBANewWorksheetFunction.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_VBANewWorksheetFunction.Border.Class = "TextBoxBorder"
        Me.tb_VBANewWorksheetFunction.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_VBANewWorksheetFunction.DisabledBackColor = System.Drawing.Color.White
        Me.tb_VBANewWorksheetFunction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_VBANewWorksheetFunction.ForeColor = System.Drawing.Color.Black
        Me.tb_VBANewWorksheetFunction.Location = New System.Drawing.Point(340, 34)
        Me.tb_VBANewWorksheetFunction.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.tb_VBANewWorksheetFunction.Name = "tb_VBANewWorksheetFunction"
        Me.tb_VBANewWorksheetFunction.Size = New System.Drawing.Size(527, 20)
        Me.tb_VBANewWorksheetFunction.TabIndex = 51
        '
        'tb_VBAValueWrittenFunction
        '
        Me.tb_VBAValueWrittenFunction.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_VBAValueWrittenFunction.Border.Class = "TextBoxBorder"
        Me.tb_VBAValueWrittenFunction.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_VBAValueWrittenFunction.DisabledBackColor = System.Drawing.Color.White
        Me.tb_VBAValueWrittenFunction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_VBAValueWrittenFunction.ForeColor = System.Drawing.Color.Black
        Me.tb_VBAValueWrittenFunction.Location = New System.Drawing.Point(340, 63)
        Me.tb_VBAValueWrittenFunction.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.tb_VBAValueWrittenFunction.Name = "tb_VBAValueWrittenFunction"
        Me.tb_VBAValueWrittenFunction.Size = New System.Drawing.Size(527, 20)
        Me.tb_VBAValueWrittenFunction.TabIndex = 53
        '
        'LiveExcelExportProfile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.rbn_2)
        Me.Controls.Add(Me.rbn_1)
        Me.Controls.Add(Me.rbn_3)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "LiveExcelExportProfile"
        Me.Size = New System.Drawing.Size(876, 391)
        CType(Me.dgv_ParameterRules, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgv_ParameterList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgv_ParameterRules As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents dgv_ParameterList As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents btn_SelectWorkbook As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_WorkbookPath As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents rbn_1 As DevComponents.DotNetBar.RibbonBar
    Private WithEvents btn_StartExport As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_StopExport As DevComponents.DotNetBar.ButtonItem
    Private WithEvents rbn_2 As DevComponents.DotNetBar.RibbonBar
    Private WithEvents btn_AddParameter As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_RemoveParameter As DevComponents.DotNetBar.ButtonItem
    Private WithEvents rbn_3 As DevComponents.DotNetBar.RibbonBar
    Private WithEvents btn_AddRule As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_RemoveSelectedRule As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_DunplicateSelected As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tb_TemplateName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chb_AutoSheetEnabled As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_VBANewWorksheetFunction As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents btn_RefreshAllData As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents LabelX6 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_VBAValueWrittenFunction As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents btn_DuplicateValue As DevComponents.DotNetBar.ButtonItem

End Class
