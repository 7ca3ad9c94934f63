Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class RaceControlMessagesDisplay
    Inherits UserControl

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
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RaceControlMessagesDisplay))
        Me.DataGridViewX1 = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.RibbonBar1 = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_ConfirmAll = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_ExportAll = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_font = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer8 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer9 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer10 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer11 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer12 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem3 = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem4 = New DevComponents.DotNetBar.LabelItem()
        Me.tb_ReferenceCar = New DevComponents.DotNetBar.TextBoxItem()
        Me.LabelItem5 = New DevComponents.DotNetBar.LabelItem()
        Me.LabelFilterStatus = New System.Windows.Forms.Label()
        Me.tlp = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_Search = New DevComponents.DotNetBar.TextBoxItem()
        Me.tb_DeltaTime = New DevComponents.DotNetBar.TextBoxItem()
        Me.tb_TimeNDecimals = New DevComponents.DotNetBar.TextBoxItem()
        Me.cb_UseDayTime = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_BlackBackground = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ClockOffsetFromFeed = New DevComponents.DotNetBar.CheckBoxItem()
        CType(Me.DataGridViewX1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DataGridViewX1
        '
        Me.DataGridViewX1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewX1.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewX1.RowTemplate.MinimumHeight = 22
        Me.DataGridViewX1.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridViewX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewX1.GridColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.DataGridViewX1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridViewX1.Name = "DataGridViewX1"
        Me.DataGridViewX1.TabIndex = 0
        '
        'RibbonBar1
        '
        Me.RibbonBar1.AutoOverflowEnabled = True
        '
        '
        '
        Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.ContainerControlProcessDialogKey = True
        Me.RibbonBar1.DragDropSupport = True
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_ConfirmAll, Me.btn_ExportAll, Me.btn_font, Me.ItemContainer8})
        Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar1.Location = New System.Drawing.Point(104, 124)
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Size = New System.Drawing.Size(446, 98)
        Me.RibbonBar1.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.RibbonBar1.TabIndex = 11
        Me.RibbonBar1.Text = "Options"
        '
        '
        '
        Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_ConfirmAll
        '
        Me.btn_ConfirmAll.Image = CType(resources.GetObject("btn_ConfirmAll.Image"), System.Drawing.Image)
        Me.btn_ConfirmAll.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_ConfirmAll.Name = "btn_ConfirmAll"
        Me.btn_ConfirmAll.SubItemsExpandWidth = 14
        Me.btn_ConfirmAll.Text = "Confirm All"
        '
        'btn_ExportAll
        '
        Me.btn_ExportAll.Image = My.Resources.Resources.CSVFileIcon_48
        Me.btn_ExportAll.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_ExportAll.Name = "btn_ExportAll"
        Me.btn_ExportAll.SubItemsExpandWidth = 14
        Me.btn_ExportAll.Text = "Export All"
        '
        'btn_font
        '
        Me.btn_font.Image = My.Resources.Resources.Font_48x48
        Me.btn_font.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_font.Name = "btn_font"
        Me.btn_font.Text = "Font"
        '
        'ItemContainer8
        '
        '
        '
        '
        Me.ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer8.ItemSpacing = 3
        Me.ItemContainer8.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer8.Name = "ItemContainer8"
        Me.ItemContainer8.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer9, Me.ItemContainer10, Me.ItemContainer11, Me.ItemContainer12})
        '
        '
        '
        Me.ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer8.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainer9
        '
        '
        '
        '
        Me.ItemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer9.Name = "ItemContainer9"
        Me.ItemContainer9.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem2, Me.tb_ReferenceCar, Me.chb_BlackBackground})
        '
        '
        '
        Me.ItemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer10
        '
        '
        '
        '
        Me.ItemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer10.Name = "ItemContainer10"
        Me.ItemContainer10.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem3, Me.tb_DeltaTime, Me.chb_ClockOffsetFromFeed})
        '
        '
        '
        Me.ItemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer11
        '
        '
        '
        '
        Me.ItemContainer11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer11.Name = "ItemContainer11"
        Me.ItemContainer11.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem4, Me.tb_TimeNDecimals, Me.cb_UseDayTime})
        '
        '
        '
        Me.ItemContainer11.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer12
        '
        '
        '
        '
        Me.ItemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer12.Name = "ItemContainer12"
        Me.ItemContainer12.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem5, Me.tb_Search})
        '
        '
        '
        Me.ItemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem2
        '
        Me.LabelItem2.Name = "LabelItem2"
        Me.LabelItem2.Text = "Reference Car"
        Me.LabelItem2.Width = 90
        '
        'tb_ReferenceCar
        '
        Me.tb_ReferenceCar.GlobalItem = False
        Me.tb_ReferenceCar.Name = "tb_ReferenceCar"
        Me.tb_ReferenceCar.Text = "TextBoxItem1"
        Me.tb_ReferenceCar.TextBoxWidth = 40
        Me.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'LabelItem3
        '
        Me.LabelItem3.Name = "LabelItem3"
        Me.LabelItem3.Text = "Offset (hrs)"
        Me.LabelItem3.Width = 90
        '
        'tb_DeltaTime
        '
        Me.tb_DeltaTime.GlobalItem = False
        Me.tb_DeltaTime.Name = "tb_DeltaTime"
        Me.tb_DeltaTime.Text = "tb_DeltaTime"
        Me.tb_DeltaTime.TextBoxWidth = 40
        Me.tb_DeltaTime.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'LabelItem4
        '
        Me.LabelItem4.Name = "LabelItem4"
        Me.LabelItem4.Text = "Display decimals"
        Me.LabelItem4.Width = 90
        '
        'tb_TimeNDecimals
        '
        Me.tb_TimeNDecimals.GlobalItem = False
        Me.tb_TimeNDecimals.Name = "tb_TimeNDecimals"
        Me.tb_TimeNDecimals.Text = "TextBoxItem1"
        Me.tb_TimeNDecimals.TextBoxWidth = 40
        Me.tb_TimeNDecimals.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'cb_UseDayTime
        '
        Me.cb_UseDayTime.GlobalItem = False
        Me.cb_UseDayTime.Name = "cb_UseDayTime"
        Me.cb_UseDayTime.Text = "Use Day Time"
        '
        'LabelItem5
        '
        Me.LabelItem5.Name = "LabelItem5"
        Me.LabelItem5.Text = "Search"
        Me.LabelItem5.Width = 90
        '
        'tb_Search
        '
        Me.tb_Search.GlobalItem = False
        Me.tb_Search.Name = "tb_Search"
        Me.tb_Search.Caption = "tb_TimeNDecimals"
        Me.tb_Search.WatermarkText = "Search"
        Me.tb_Search.TextBoxWidth = 180
        Me.tb_Search.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'chb_BlackBackground
        '
        Me.chb_BlackBackground.GlobalItem = False
        Me.chb_BlackBackground.Name = "chb_BlackBackground"
        Me.chb_BlackBackground.Text = "Black Background"
        '
        'chb_ClockOffsetFromFeed
        '
        Me.chb_ClockOffsetFromFeed.GlobalItem = False
        Me.chb_ClockOffsetFromFeed.Name = "chb_ClockOffsetFromFeed"
        Me.chb_ClockOffsetFromFeed.Text = "Clock offset from feed"
        '
        'LabelFilterStatus
        '
        Me.LabelFilterStatus.AutoSize = True
        Me.LabelFilterStatus.Location = New System.Drawing.Point(0, 0)
        Me.LabelFilterStatus.Name = "LabelFilterStatus"
        Me.LabelFilterStatus.TabIndex = 0
        Me.LabelFilterStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelFilterStatus.ForeColor = System.Drawing.Color.Red
        '
        'tlp
        '
        Me.tlp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp.ColumnCount = 1
        Me.tlp.RowCount = 2
        Me.tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0!))
        Me.tlp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp.Controls.Add(Me.LabelFilterStatus)
        Me.tlp.Controls.Add(Me.DataGridViewX1)
        '
        'RaceControlMessagesDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar1)
        Me.Controls.Add(Me.tlp)
        Me.Name = "RaceControlMessagesDisplay"
        Me.Size = New System.Drawing.Size(655, 346)
        CType(Me.DataGridViewX1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DataGridViewX1 As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer8 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer9 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer10 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer11 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer12 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_ReferenceCar As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents LabelItem3 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_DeltaTime As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents cb_UseDayTime As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents LabelItem4 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_TimeNDecimals As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents LabelItem5 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_Search As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents btn_ConfirmAll As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents chb_BlackBackground As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ClockOffsetFromFeed As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents btn_font As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btn_ExportAll As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents LabelFilterStatus As Label
    Friend WithEvents tlp As TableLayoutPanel
End Class
