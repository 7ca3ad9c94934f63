<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportProfileControl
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim SuperTabColorTable1 As DevComponents.DotNetBar.Rendering.SuperTabColorTable = New DevComponents.DotNetBar.Rendering.SuperTabColorTable()
        Me.SuperTabControl1 = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel1 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelX7 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX16 = New DevComponents.DotNetBar.LabelX()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.ReportCommentsImagesControl1 = New BrivoVik.Desktop.ReportCommentsImagesControl()
        Me.tb_Comments = New DevComponents.DotNetBar.Controls.RichTextBoxEx()
        Me.LabelX15 = New DevComponents.DotNetBar.LabelX()
        Me.chb_PDFFormat = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chb_HTMLFormat = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.LabelX14 = New DevComponents.DotNetBar.LabelX()
        Me.btn_ClearTrackImageSelection = New DevComponents.DotNetBar.ButtonX()
        Me.btn_ClearCustomLogoSelection = New DevComponents.DotNetBar.ButtonX()
        Me.pic_TrackMap = New System.Windows.Forms.PictureBox()
        Me.pic_CustomImage = New System.Windows.Forms.PictureBox()
        Me.LabelX12 = New DevComponents.DotNetBar.LabelX()
        Me.tb_SessionName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX11 = New DevComponents.DotNetBar.LabelX()
        Me.tb_EventName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btn_SelectTrackImage = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX10 = New DevComponents.DotNetBar.LabelX()
        Me.tb_TrackImageFilePath = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.chb_IncludeTitlePage = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.tb_ReportTitle = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.tb_Championship = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.btn_SelectCustomLogoFile = New DevComponents.DotNetBar.ButtonX()
        Me.tb_Date = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX6 = New DevComponents.DotNetBar.LabelX()
        Me.tb_Cars = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tb_CustomLogoFilePath = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.tb_ExecutiveSummary = New DevComponents.DotNetBar.Controls.RichTextBoxEx()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.SuperTabItem1 = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel2 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.DoubleBufferedTableLayoutPanel1 = New BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel(Me.components)
        Me.ReportChapterListControl1 = New BrivoVik.Desktop.ReportChapterListControl()
        Me.SuperTabItem2 = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel3 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.pan_Custom = New System.Windows.Forms.Panel()
        Me.btn_PopulateProfile = New DevComponents.DotNetBar.ButtonX()
        Me.btn_RemoveAll = New DevComponents.DotNetBar.ButtonX()
        Me.DataGridViewX1 = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.SuperTabItem3 = New DevComponents.DotNetBar.SuperTabItem()
        Me.rbn_CustomReport = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_GenerateCustomReport = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonBar1 = New DevComponents.DotNetBar.RibbonBar()
        Me.ButtonItem1 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem2 = New DevComponents.DotNetBar.ButtonItem()
        Me.rbn_Auto = New DevComponents.DotNetBar.RibbonBar()
        Me.btn_GenerateAutoReport = New DevComponents.DotNetBar.ButtonItem()
        Me.btn_AddChapter = New DevComponents.DotNetBar.ButtonItem()
        CType(Me.SuperTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl1.SuspendLayout()
        Me.SuperTabControlPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.pic_TrackMap, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pic_CustomImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControlPanel2.SuspendLayout()
        Me.DoubleBufferedTableLayoutPanel1.SuspendLayout()
        Me.SuperTabControlPanel3.SuspendLayout()
        Me.pan_Custom.SuspendLayout()
        CType(Me.DataGridViewX1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SuperTabControl1
        '
        '
        '
        '
        Me.SuperTabControl1.ControlBox.CloseBox.Name = ""
        '
        '
        '
        Me.SuperTabControl1.ControlBox.MenuBox.Name = ""
        Me.SuperTabControl1.ControlBox.Name = ""
        Me.SuperTabControl1.ControlBox.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabControl1.ControlBox.MenuBox, Me.SuperTabControl1.ControlBox.CloseBox})
        Me.SuperTabControl1.Controls.Add(Me.SuperTabControlPanel1)
        Me.SuperTabControl1.Controls.Add(Me.SuperTabControlPanel2)
        Me.SuperTabControl1.Controls.Add(Me.SuperTabControlPanel3)
        Me.SuperTabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControl1.Location = New System.Drawing.Point(0, 0)
        Me.SuperTabControl1.Name = "SuperTabControl1"
        Me.SuperTabControl1.ReorderTabsEnabled = True
        Me.SuperTabControl1.SelectedTabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl1.SelectedTabIndex = 0
        Me.SuperTabControl1.Size = New System.Drawing.Size(1033, 679)
        Me.SuperTabControl1.TabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SuperTabControl1.TabIndex = 47
        Me.SuperTabControl1.Tabs.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.SuperTabItem1, Me.SuperTabItem2, Me.SuperTabItem3})
        SuperTabColorTable1.SelectionMarker = System.Drawing.Color.Red
        Me.SuperTabControl1.TabStripColor = SuperTabColorTable1
        Me.SuperTabControl1.TabStyle = DevComponents.DotNetBar.eSuperTabStyle.Office2010BackstageBlue
        Me.SuperTabControl1.Text = "SuperTabControl1"
        '
        'SuperTabControlPanel1
        '
        Me.SuperTabControlPanel1.AutoScroll = True
        Me.SuperTabControlPanel1.Controls.Add(Me.Panel1)
        Me.SuperTabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel1.Location = New System.Drawing.Point(0, 33)
        Me.SuperTabControlPanel1.Name = "SuperTabControlPanel1"
        Me.SuperTabControlPanel1.Size = New System.Drawing.Size(1033, 597)
        Me.SuperTabControlPanel1.TabIndex = 1
        Me.SuperTabControlPanel1.TabItem = Me.SuperTabItem1
        '
        'Panel1
        '
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.LabelX7)
        Me.Panel1.Controls.Add(Me.LabelX16)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.tb_Comments)
        Me.Panel1.Controls.Add(Me.LabelX15)
        Me.Panel1.Controls.Add(Me.chb_PDFFormat)
        Me.Panel1.Controls.Add(Me.chb_HTMLFormat)
        Me.Panel1.Controls.Add(Me.LabelX14)
        Me.Panel1.Controls.Add(Me.btn_ClearTrackImageSelection)
        Me.Panel1.Controls.Add(Me.btn_ClearCustomLogoSelection)
        Me.Panel1.Controls.Add(Me.pic_TrackMap)
        Me.Panel1.Controls.Add(Me.pic_CustomImage)
        Me.Panel1.Controls.Add(Me.LabelX12)
        Me.Panel1.Controls.Add(Me.tb_SessionName)
        Me.Panel1.Controls.Add(Me.LabelX11)
        Me.Panel1.Controls.Add(Me.tb_EventName)
        Me.Panel1.Controls.Add(Me.btn_SelectTrackImage)
        Me.Panel1.Controls.Add(Me.LabelX10)
        Me.Panel1.Controls.Add(Me.tb_TrackImageFilePath)
        Me.Panel1.Controls.Add(Me.chb_IncludeTitlePage)
        Me.Panel1.Controls.Add(Me.LabelX2)
        Me.Panel1.Controls.Add(Me.tb_ReportTitle)
        Me.Panel1.Controls.Add(Me.LabelX1)
        Me.Panel1.Controls.Add(Me.tb_Championship)
        Me.Panel1.Controls.Add(Me.LabelX3)
        Me.Panel1.Controls.Add(Me.btn_SelectCustomLogoFile)
        Me.Panel1.Controls.Add(Me.tb_Date)
        Me.Panel1.Controls.Add(Me.LabelX6)
        Me.Panel1.Controls.Add(Me.tb_Cars)
        Me.Panel1.Controls.Add(Me.tb_CustomLogoFilePath)
        Me.Panel1.Controls.Add(Me.LabelX5)
        Me.Panel1.Controls.Add(Me.tb_ExecutiveSummary)
        Me.Panel1.Controls.Add(Me.LabelX4)
        Me.Panel1.Location = New System.Drawing.Point(151, 14)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(715, 1106)
        Me.Panel1.TabIndex = 2
        '
        'LabelX7
        '
        Me.LabelX7.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX7.AutoSize = True
        Me.LabelX7.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX7.Location = New System.Drawing.Point(188, 733)
        Me.LabelX7.Name = "LabelX7"
        Me.LabelX7.Size = New System.Drawing.Size(342, 15)
        Me.LabelX7.TabIndex = 55
        Me.LabelX7.Text = "NOTE: Use [[Image_Name]] to insert an image. Example: [[My_Logo]]"
        '
        'LabelX16
        '
        Me.LabelX16.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX16.AutoSize = True
        Me.LabelX16.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX16.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX16.Location = New System.Drawing.Point(84, 758)
        Me.LabelX16.Name = "LabelX16"
        Me.LabelX16.Size = New System.Drawing.Size(98, 15)
        Me.LabelX16.TabIndex = 54
        Me.LabelX16.Text = "Comments Images:"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.ReportCommentsImagesControl1)
        Me.Panel2.Location = New System.Drawing.Point(187, 755)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(448, 333)
        Me.Panel2.TabIndex = 53
        '
        'ReportCommentsImagesControl1
        '
        Me.ReportCommentsImagesControl1.BackColor = System.Drawing.Color.White
        Me.ReportCommentsImagesControl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReportCommentsImagesControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReportCommentsImagesControl1.Location = New System.Drawing.Point(0, 0)
        Me.ReportCommentsImagesControl1.Name = "ReportCommentsImagesControl1"
        Me.ReportCommentsImagesControl1.Size = New System.Drawing.Size(448, 333)
        Me.ReportCommentsImagesControl1.TabIndex = 0
        '
        'tb_Comments
        '
        Me.tb_Comments.Anchor = System.Windows.Forms.AnchorStyles.Top
        '
        '
        '
        Me.tb_Comments.BackgroundStyle.Class = "RichTextBoxBorder"
        Me.tb_Comments.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_Comments.Location = New System.Drawing.Point(188, 598)
        Me.tb_Comments.Name = "tb_Comments"
        Me.tb_Comments.Rtf = "{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fnil\fcharset0 Microsoft Sa" & _
    "ns Serif;}}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "\viewkind4\uc1\pard\f0\fs17\par" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.tb_Comments.Size = New System.Drawing.Size(448, 132)
        Me.tb_Comments.TabIndex = 51
        '
        'LabelX15
        '
        Me.LabelX15.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX15.AutoSize = True
        Me.LabelX15.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX15.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX15.Location = New System.Drawing.Point(123, 598)
        Me.LabelX15.Name = "LabelX15"
        Me.LabelX15.Size = New System.Drawing.Size(59, 15)
        Me.LabelX15.TabIndex = 52
        Me.LabelX15.Text = "Comments:"
        '
        'chb_PDFFormat
        '
        Me.chb_PDFFormat.Anchor = System.Windows.Forms.AnchorStyles.Top
        '
        '
        '
        Me.chb_PDFFormat.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_PDFFormat.Location = New System.Drawing.Point(188, 87)
        Me.chb_PDFFormat.Name = "chb_PDFFormat"
        Me.chb_PDFFormat.Size = New System.Drawing.Size(140, 23)
        Me.chb_PDFFormat.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.chb_PDFFormat.TabIndex = 3
        Me.chb_PDFFormat.Text = "PDF"
        '
        'chb_HTMLFormat
        '
        Me.chb_HTMLFormat.Anchor = System.Windows.Forms.AnchorStyles.Top
        '
        '
        '
        Me.chb_HTMLFormat.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_HTMLFormat.Location = New System.Drawing.Point(188, 65)
        Me.chb_HTMLFormat.Name = "chb_HTMLFormat"
        Me.chb_HTMLFormat.Size = New System.Drawing.Size(140, 23)
        Me.chb_HTMLFormat.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.chb_HTMLFormat.TabIndex = 2
        Me.chb_HTMLFormat.Text = "HTML"
        '
        'LabelX14
        '
        Me.LabelX14.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX14.AutoSize = True
        Me.LabelX14.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX14.Location = New System.Drawing.Point(109, 69)
        Me.LabelX14.Name = "LabelX14"
        Me.LabelX14.Size = New System.Drawing.Size(73, 15)
        Me.LabelX14.TabIndex = 50
        Me.LabelX14.Text = "Report format:"
        '
        'btn_ClearTrackImageSelection
        '
        Me.btn_ClearTrackImageSelection.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_ClearTrackImageSelection.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_ClearTrackImageSelection.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btn_ClearTrackImageSelection.Location = New System.Drawing.Point(492, 344)
        Me.btn_ClearTrackImageSelection.Name = "btn_ClearTrackImageSelection"
        Me.btn_ClearTrackImageSelection.Size = New System.Drawing.Size(52, 92)
        Me.btn_ClearTrackImageSelection.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_ClearTrackImageSelection.TabIndex = 12
        Me.btn_ClearTrackImageSelection.Text = "Clear" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Selection"
        '
        'btn_ClearCustomLogoSelection
        '
        Me.btn_ClearCustomLogoSelection.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_ClearCustomLogoSelection.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_ClearCustomLogoSelection.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btn_ClearCustomLogoSelection.Location = New System.Drawing.Point(492, 246)
        Me.btn_ClearCustomLogoSelection.Name = "btn_ClearCustomLogoSelection"
        Me.btn_ClearCustomLogoSelection.Size = New System.Drawing.Size(52, 92)
        Me.btn_ClearCustomLogoSelection.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_ClearCustomLogoSelection.TabIndex = 10
        Me.btn_ClearCustomLogoSelection.Text = "Clear" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Selection"
        '
        'pic_TrackMap
        '
        Me.pic_TrackMap.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.pic_TrackMap.Location = New System.Drawing.Point(188, 344)
        Me.pic_TrackMap.Name = "pic_TrackMap"
        Me.pic_TrackMap.Size = New System.Drawing.Size(270, 92)
        Me.pic_TrackMap.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic_TrackMap.TabIndex = 47
        Me.pic_TrackMap.TabStop = False
        '
        'pic_CustomImage
        '
        Me.pic_CustomImage.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.pic_CustomImage.Location = New System.Drawing.Point(188, 246)
        Me.pic_CustomImage.Name = "pic_CustomImage"
        Me.pic_CustomImage.Size = New System.Drawing.Size(270, 92)
        Me.pic_CustomImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic_CustomImage.TabIndex = 46
        Me.pic_CustomImage.TabStop = False
        '
        'LabelX12
        '
        Me.LabelX12.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX12.AutoSize = True
        Me.LabelX12.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX12.Location = New System.Drawing.Point(137, 169)
        Me.LabelX12.Name = "LabelX12"
        Me.LabelX12.Size = New System.Drawing.Size(45, 15)
        Me.LabelX12.TabIndex = 45
        Me.LabelX12.Text = "Session:"
        '
        'tb_SessionName
        '
        Me.tb_SessionName.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_SessionName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_SessionName.Border.Class = "TextBoxBorder"
        Me.tb_SessionName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_SessionName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_SessionName.ForeColor = System.Drawing.Color.Black
        Me.tb_SessionName.Location = New System.Drawing.Point(188, 168)
        Me.tb_SessionName.Name = "tb_SessionName"
        Me.tb_SessionName.Size = New System.Drawing.Size(270, 20)
        Me.tb_SessionName.TabIndex = 6
        '
        'LabelX11
        '
        Me.LabelX11.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX11.AutoSize = True
        Me.LabelX11.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX11.Location = New System.Drawing.Point(148, 143)
        Me.LabelX11.Name = "LabelX11"
        Me.LabelX11.Size = New System.Drawing.Size(34, 15)
        Me.LabelX11.TabIndex = 43
        Me.LabelX11.Text = "Event:"
        '
        'tb_EventName
        '
        Me.tb_EventName.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_EventName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_EventName.Border.Class = "TextBoxBorder"
        Me.tb_EventName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_EventName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_EventName.ForeColor = System.Drawing.Color.Black
        Me.tb_EventName.Location = New System.Drawing.Point(188, 142)
        Me.tb_EventName.Name = "tb_EventName"
        Me.tb_EventName.Size = New System.Drawing.Size(270, 20)
        Me.tb_EventName.TabIndex = 5
        '
        'btn_SelectTrackImage
        '
        Me.btn_SelectTrackImage.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SelectTrackImage.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_SelectTrackImage.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btn_SelectTrackImage.Location = New System.Drawing.Point(464, 344)
        Me.btn_SelectTrackImage.Name = "btn_SelectTrackImage"
        Me.btn_SelectTrackImage.Size = New System.Drawing.Size(22, 92)
        Me.btn_SelectTrackImage.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_SelectTrackImage.TabIndex = 11
        Me.btn_SelectTrackImage.Text = "..."
        '
        'LabelX10
        '
        Me.LabelX10.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX10.AutoSize = True
        Me.LabelX10.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX10.Location = New System.Drawing.Point(115, 347)
        Me.LabelX10.Name = "LabelX10"
        Me.LabelX10.Size = New System.Drawing.Size(67, 15)
        Me.LabelX10.TabIndex = 41
        Me.LabelX10.Text = "Track Image:"
        '
        'tb_TrackImageFilePath
        '
        Me.tb_TrackImageFilePath.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_TrackImageFilePath.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_TrackImageFilePath.Border.Class = "TextBoxBorder"
        Me.tb_TrackImageFilePath.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_TrackImageFilePath.DisabledBackColor = System.Drawing.Color.White
        Me.tb_TrackImageFilePath.ForeColor = System.Drawing.Color.Black
        Me.tb_TrackImageFilePath.Location = New System.Drawing.Point(188, 344)
        Me.tb_TrackImageFilePath.Name = "tb_TrackImageFilePath"
        Me.tb_TrackImageFilePath.Size = New System.Drawing.Size(270, 20)
        Me.tb_TrackImageFilePath.TabIndex = 9
        '
        'chb_IncludeTitlePage
        '
        Me.chb_IncludeTitlePage.Anchor = System.Windows.Forms.AnchorStyles.Top
        '
        '
        '
        Me.chb_IncludeTitlePage.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_IncludeTitlePage.Location = New System.Drawing.Point(188, 10)
        Me.chb_IncludeTitlePage.Name = "chb_IncludeTitlePage"
        Me.chb_IncludeTitlePage.Size = New System.Drawing.Size(140, 23)
        Me.chb_IncludeTitlePage.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.chb_IncludeTitlePage.TabIndex = 0
        Me.chb_IncludeTitlePage.Text = "Include Title Page"
        '
        'LabelX2
        '
        Me.LabelX2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX2.AutoSize = True
        Me.LabelX2.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(123, 40)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(59, 15)
        Me.LabelX2.TabIndex = 26
        Me.LabelX2.Text = "Report title:"
        '
        'tb_ReportTitle
        '
        Me.tb_ReportTitle.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_ReportTitle.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_ReportTitle.Border.Class = "TextBoxBorder"
        Me.tb_ReportTitle.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_ReportTitle.DisabledBackColor = System.Drawing.Color.White
        Me.tb_ReportTitle.ForeColor = System.Drawing.Color.Black
        Me.tb_ReportTitle.Location = New System.Drawing.Point(188, 39)
        Me.tb_ReportTitle.Name = "tb_ReportTitle"
        Me.tb_ReportTitle.Size = New System.Drawing.Size(270, 20)
        Me.tb_ReportTitle.TabIndex = 1
        Me.tb_ReportTitle.Text = "DEMO REPORT"
        '
        'LabelX1
        '
        Me.LabelX1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(106, 117)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(76, 15)
        Me.LabelX1.TabIndex = 28
        Me.LabelX1.Text = "Championship:"
        '
        'tb_Championship
        '
        Me.tb_Championship.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_Championship.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_Championship.Border.Class = "TextBoxBorder"
        Me.tb_Championship.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_Championship.DisabledBackColor = System.Drawing.Color.White
        Me.tb_Championship.ForeColor = System.Drawing.Color.Black
        Me.tb_Championship.Location = New System.Drawing.Point(188, 116)
        Me.tb_Championship.Name = "tb_Championship"
        Me.tb_Championship.Size = New System.Drawing.Size(270, 20)
        Me.tb_Championship.TabIndex = 4
        '
        'LabelX3
        '
        Me.LabelX3.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX3.AutoSize = True
        Me.LabelX3.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Location = New System.Drawing.Point(153, 195)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(29, 15)
        Me.LabelX3.TabIndex = 30
        Me.LabelX3.Text = "Date:"
        '
        'btn_SelectCustomLogoFile
        '
        Me.btn_SelectCustomLogoFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SelectCustomLogoFile.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_SelectCustomLogoFile.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btn_SelectCustomLogoFile.Location = New System.Drawing.Point(464, 246)
        Me.btn_SelectCustomLogoFile.Name = "btn_SelectCustomLogoFile"
        Me.btn_SelectCustomLogoFile.Size = New System.Drawing.Size(22, 92)
        Me.btn_SelectCustomLogoFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_SelectCustomLogoFile.TabIndex = 9
        Me.btn_SelectCustomLogoFile.Text = "..."
        '
        'tb_Date
        '
        Me.tb_Date.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_Date.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_Date.Border.Class = "TextBoxBorder"
        Me.tb_Date.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_Date.DisabledBackColor = System.Drawing.Color.White
        Me.tb_Date.ForeColor = System.Drawing.Color.Black
        Me.tb_Date.Location = New System.Drawing.Point(188, 194)
        Me.tb_Date.Name = "tb_Date"
        Me.tb_Date.Size = New System.Drawing.Size(270, 20)
        Me.tb_Date.TabIndex = 7
        '
        'LabelX6
        '
        Me.LabelX6.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX6.AutoSize = True
        Me.LabelX6.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX6.Location = New System.Drawing.Point(111, 249)
        Me.LabelX6.Name = "LabelX6"
        Me.LabelX6.Size = New System.Drawing.Size(71, 15)
        Me.LabelX6.TabIndex = 38
        Me.LabelX6.Text = "Custom Logo:"
        '
        'tb_Cars
        '
        Me.tb_Cars.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_Cars.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_Cars.Border.Class = "TextBoxBorder"
        Me.tb_Cars.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_Cars.DisabledBackColor = System.Drawing.Color.White
        Me.tb_Cars.ForeColor = System.Drawing.Color.Black
        Me.tb_Cars.Location = New System.Drawing.Point(188, 220)
        Me.tb_Cars.Name = "tb_Cars"
        Me.tb_Cars.Size = New System.Drawing.Size(270, 20)
        Me.tb_Cars.TabIndex = 8
        '
        'tb_CustomLogoFilePath
        '
        Me.tb_CustomLogoFilePath.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_CustomLogoFilePath.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_CustomLogoFilePath.Border.Class = "TextBoxBorder"
        Me.tb_CustomLogoFilePath.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_CustomLogoFilePath.DisabledBackColor = System.Drawing.Color.White
        Me.tb_CustomLogoFilePath.ForeColor = System.Drawing.Color.Black
        Me.tb_CustomLogoFilePath.Location = New System.Drawing.Point(188, 246)
        Me.tb_CustomLogoFilePath.Name = "tb_CustomLogoFilePath"
        Me.tb_CustomLogoFilePath.Size = New System.Drawing.Size(270, 20)
        Me.tb_CustomLogoFilePath.TabIndex = 7
        Me.tb_CustomLogoFilePath.Visible = False
        '
        'LabelX5
        '
        Me.LabelX5.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX5.AutoSize = True
        Me.LabelX5.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX5.Location = New System.Drawing.Point(146, 221)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(36, 15)
        Me.LabelX5.TabIndex = 34
        Me.LabelX5.Text = "Car(s):"
        '
        'tb_ExecutiveSummary
        '
        Me.tb_ExecutiveSummary.Anchor = System.Windows.Forms.AnchorStyles.Top
        '
        '
        '
        Me.tb_ExecutiveSummary.BackgroundStyle.Class = "RichTextBoxBorder"
        Me.tb_ExecutiveSummary.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_ExecutiveSummary.Location = New System.Drawing.Point(188, 442)
        Me.tb_ExecutiveSummary.Name = "tb_ExecutiveSummary"
        Me.tb_ExecutiveSummary.Rtf = "{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fnil\fcharset0 Microsoft Sa" & _
    "ns Serif;}}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "\viewkind4\uc1\pard\f0\fs17\par" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.tb_ExecutiveSummary.Size = New System.Drawing.Size(448, 150)
        Me.tb_ExecutiveSummary.TabIndex = 13
        '
        'LabelX4
        '
        Me.LabelX4.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.LabelX4.AutoSize = True
        Me.LabelX4.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Location = New System.Drawing.Point(79, 443)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(103, 15)
        Me.LabelX4.TabIndex = 36
        Me.LabelX4.Text = "Executive Summary:"
        '
        'SuperTabItem1
        '
        Me.SuperTabItem1.AttachedControl = Me.SuperTabControlPanel1
        Me.SuperTabItem1.GlobalItem = False
        Me.SuperTabItem1.Name = "SuperTabItem1"
        Me.SuperTabItem1.PredefinedColor = DevComponents.DotNetBar.eTabItemColor.Blue
        Me.SuperTabItem1.Text = "Report Configuration"
        '
        'SuperTabControlPanel2
        '
        Me.SuperTabControlPanel2.Controls.Add(Me.DoubleBufferedTableLayoutPanel1)
        Me.SuperTabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel2.Location = New System.Drawing.Point(0, 33)
        Me.SuperTabControlPanel2.Name = "SuperTabControlPanel2"
        Me.SuperTabControlPanel2.Size = New System.Drawing.Size(1033, 597)
        Me.SuperTabControlPanel2.TabIndex = 0
        Me.SuperTabControlPanel2.TabItem = Me.SuperTabItem2
        '
        'DoubleBufferedTableLayoutPanel1
        '
        Me.DoubleBufferedTableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.DoubleBufferedTableLayoutPanel1.ColumnCount = 3
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 715.0!))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.ReportChapterListControl1, 1, 0)
        Me.DoubleBufferedTableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DoubleBufferedTableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.DoubleBufferedTableLayoutPanel1.Name = "DoubleBufferedTableLayoutPanel1"
        Me.DoubleBufferedTableLayoutPanel1.RowCount = 1
        Me.DoubleBufferedTableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.DoubleBufferedTableLayoutPanel1.Size = New System.Drawing.Size(1033, 597)
        Me.DoubleBufferedTableLayoutPanel1.TabIndex = 1
        '
        'ReportChapterListControl1
        '
        Me.ReportChapterListControl1.BackColor = System.Drawing.Color.White
        Me.ReportChapterListControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReportChapterListControl1.Location = New System.Drawing.Point(164, 5)
        Me.ReportChapterListControl1.Margin = New System.Windows.Forms.Padding(5)
        Me.ReportChapterListControl1.Name = "ReportChapterListControl1"
        Me.ReportChapterListControl1.Size = New System.Drawing.Size(705, 587)
        Me.ReportChapterListControl1.TabIndex = 0
        '
        'SuperTabItem2
        '
        Me.SuperTabItem2.AttachedControl = Me.SuperTabControlPanel2
        Me.SuperTabItem2.GlobalItem = False
        Me.SuperTabItem2.Name = "SuperTabItem2"
        Me.SuperTabItem2.PredefinedColor = DevComponents.DotNetBar.eTabItemColor.Blue
        Me.SuperTabItem2.Text = "Auto Report"
        '
        'SuperTabControlPanel3
        '
        Me.SuperTabControlPanel3.AutoScroll = True
        Me.SuperTabControlPanel3.Controls.Add(Me.pan_Custom)
        Me.SuperTabControlPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperTabControlPanel3.Location = New System.Drawing.Point(0, 33)
        Me.SuperTabControlPanel3.Name = "SuperTabControlPanel3"
        Me.SuperTabControlPanel3.Size = New System.Drawing.Size(1033, 646)
        Me.SuperTabControlPanel3.TabIndex = 0
        Me.SuperTabControlPanel3.TabItem = Me.SuperTabItem3
        '
        'pan_Custom
        '
        Me.pan_Custom.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.pan_Custom.BackColor = System.Drawing.Color.Transparent
        Me.pan_Custom.Controls.Add(Me.btn_PopulateProfile)
        Me.pan_Custom.Controls.Add(Me.btn_RemoveAll)
        Me.pan_Custom.Controls.Add(Me.DataGridViewX1)
        Me.pan_Custom.Location = New System.Drawing.Point(159, 17)
        Me.pan_Custom.Name = "pan_Custom"
        Me.pan_Custom.Size = New System.Drawing.Size(715, 432)
        Me.pan_Custom.TabIndex = 5
        '
        'btn_PopulateProfile
        '
        Me.btn_PopulateProfile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_PopulateProfile.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btn_PopulateProfile.Location = New System.Drawing.Point(7, 11)
        Me.btn_PopulateProfile.Name = "btn_PopulateProfile"
        Me.btn_PopulateProfile.Size = New System.Drawing.Size(698, 33)
        Me.btn_PopulateProfile.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_PopulateProfile.TabIndex = 0
        Me.btn_PopulateProfile.Text = "Populate Profile"
        '
        'btn_RemoveAll
        '
        Me.btn_RemoveAll.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_RemoveAll.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btn_RemoveAll.Location = New System.Drawing.Point(7, 50)
        Me.btn_RemoveAll.Name = "btn_RemoveAll"
        Me.btn_RemoveAll.Size = New System.Drawing.Size(698, 33)
        Me.btn_RemoveAll.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_RemoveAll.TabIndex = 11
        Me.btn_RemoveAll.Text = "Clear"
        '
        'DataGridViewX1
        '
        Me.DataGridViewX1.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewX1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewX1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewX1.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewX1.EnableHeadersVisualStyles = False
        Me.DataGridViewX1.GridColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.DataGridViewX1.Location = New System.Drawing.Point(7, 89)
        Me.DataGridViewX1.Name = "DataGridViewX1"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewX1.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewX1.Size = New System.Drawing.Size(698, 328)
        Me.DataGridViewX1.TabIndex = 1
        '
        'SuperTabItem3
        '
        Me.SuperTabItem3.AttachedControl = Me.SuperTabControlPanel3
        Me.SuperTabItem3.GlobalItem = False
        Me.SuperTabItem3.Name = "SuperTabItem3"
        Me.SuperTabItem3.PredefinedColor = DevComponents.DotNetBar.eTabItemColor.Blue
        Me.SuperTabItem3.Text = "Custom Report"
        '
        'rbn_CustomReport
        '
        Me.rbn_CustomReport.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_CustomReport.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_CustomReport.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_CustomReport.ContainerControlProcessDialogKey = True
        Me.rbn_CustomReport.DragDropSupport = True
        Me.rbn_CustomReport.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_GenerateCustomReport})
        Me.rbn_CustomReport.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_CustomReport.Location = New System.Drawing.Point(244, 266)
        Me.rbn_CustomReport.Name = "rbn_CustomReport"
        Me.rbn_CustomReport.Size = New System.Drawing.Size(544, 98)
        Me.rbn_CustomReport.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.rbn_CustomReport.TabIndex = 48
        Me.rbn_CustomReport.Text = "Custom Report"
        '
        '
        '
        Me.rbn_CustomReport.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_CustomReport.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_GenerateCustomReport
        '
        Me.btn_GenerateCustomReport.Image = Global.BrivoVik.Desktop.My.Resources.Resources.QuickReport_48
        Me.btn_GenerateCustomReport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_GenerateCustomReport.Name = "btn_GenerateCustomReport"
        Me.btn_GenerateCustomReport.SubItemsExpandWidth = 14
        Me.btn_GenerateCustomReport.Text = "Generate" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Custom Report"
        '
        'RibbonBar1
        '
        Me.RibbonBar1.AutoOverflowEnabled = True
        '
        '
        '
        Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.ContainerControlProcessDialogKey = True
        Me.RibbonBar1.DragDropSupport = True
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem1, Me.ButtonItem2})
        Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar1.Location = New System.Drawing.Point(252, 274)
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Size = New System.Drawing.Size(544, 98)
        Me.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.RibbonBar1.TabIndex = 49
        Me.RibbonBar1.Text = "Stopwatch Options"
        '
        '
        '
        Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ButtonItem1
        '
        Me.ButtonItem1.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Back_48
        Me.ButtonItem1.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem1.Name = "ButtonItem1"
        Me.ButtonItem1.SubItemsExpandWidth = 14
        Me.ButtonItem1.Text = "Generate" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Auto Report"
        '
        'ButtonItem2
        '
        Me.ButtonItem2.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Back_48
        Me.ButtonItem2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem2.Name = "ButtonItem2"
        Me.ButtonItem2.SubItemsExpandWidth = 14
        Me.ButtonItem2.Text = "Generate" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Custom Report"
        '
        'rbn_Auto
        '
        Me.rbn_Auto.AutoOverflowEnabled = True
        '
        '
        '
        Me.rbn_Auto.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_Auto.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_Auto.ContainerControlProcessDialogKey = True
        Me.rbn_Auto.DragDropSupport = True
        Me.rbn_Auto.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_GenerateAutoReport, Me.btn_AddChapter})
        Me.rbn_Auto.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_Auto.Location = New System.Drawing.Point(0, 0)
        Me.rbn_Auto.Name = "rbn_Auto"
        Me.rbn_Auto.Size = New System.Drawing.Size(544, 98)
        Me.rbn_Auto.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.rbn_Auto.TabIndex = 49
        Me.rbn_Auto.Text = "Auto Report"
        '
        '
        '
        Me.rbn_Auto.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.rbn_Auto.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_GenerateAutoReport
        '
        Me.btn_GenerateAutoReport.Image = Global.BrivoVik.Desktop.My.Resources.Resources.QuickReport_48
        Me.btn_GenerateAutoReport.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_GenerateAutoReport.Name = "btn_GenerateAutoReport"
        Me.btn_GenerateAutoReport.SubItemsExpandWidth = 14
        Me.btn_GenerateAutoReport.Text = "Generate" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Auto Report"
        '
        'btn_AddChapter
        '
        Me.btn_AddChapter.Image = Global.BrivoVik.Desktop.My.Resources.Resources.BlankFile_48
        Me.btn_AddChapter.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_AddChapter.Name = "btn_AddChapter"
        Me.btn_AddChapter.SubItemsExpandWidth = 14
        Me.btn_AddChapter.Text = "Add Chapter"
        '
        'ReportProfileControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.rbn_Auto)
        Me.Controls.Add(Me.rbn_CustomReport)
        Me.Controls.Add(Me.SuperTabControl1)
        Me.Name = "ReportProfileControl"
        Me.Size = New System.Drawing.Size(1033, 630)
        CType(Me.SuperTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SuperTabControl1.ResumeLayout(False)
        Me.SuperTabControlPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        CType(Me.pic_TrackMap, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pic_CustomImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SuperTabControlPanel2.ResumeLayout(False)
        Me.DoubleBufferedTableLayoutPanel1.ResumeLayout(False)
        Me.SuperTabControlPanel3.ResumeLayout(False)
        Me.pan_Custom.ResumeLayout(False)
        CType(Me.DataGridViewX1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SuperTabControl1 As DevComponents.DotNetBar.SuperTabControl
    Friend WithEvents SuperTabControlPanel1 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents SuperTabItem1 As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents LabelX16 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents ReportCommentsImagesControl1 As BrivoVik.Desktop.ReportCommentsImagesControl
    Friend WithEvents tb_Comments As DevComponents.DotNetBar.Controls.RichTextBoxEx
    Friend WithEvents LabelX15 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chb_PDFFormat As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chb_HTMLFormat As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX14 As DevComponents.DotNetBar.LabelX
    Friend WithEvents btn_ClearTrackImageSelection As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_ClearCustomLogoSelection As DevComponents.DotNetBar.ButtonX
    Friend WithEvents pic_TrackMap As System.Windows.Forms.PictureBox
    Friend WithEvents pic_CustomImage As System.Windows.Forms.PictureBox
    Friend WithEvents LabelX12 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_SessionName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX11 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_EventName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btn_SelectTrackImage As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX10 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_TrackImageFilePath As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chb_IncludeTitlePage As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_ReportTitle As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_Championship As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents btn_SelectCustomLogoFile As DevComponents.DotNetBar.ButtonX
    Friend WithEvents tb_Date As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX6 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_Cars As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents tb_CustomLogoFilePath As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_ExecutiveSummary As DevComponents.DotNetBar.Controls.RichTextBoxEx
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents SuperTabControlPanel2 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents ReportChapterListControl1 As BrivoVik.Desktop.ReportChapterListControl
    Friend WithEvents SuperTabItem2 As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents SuperTabControlPanel3 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents pan_Custom As System.Windows.Forms.Panel
    Friend WithEvents btn_PopulateProfile As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_RemoveAll As DevComponents.DotNetBar.ButtonX
    Friend WithEvents DataGridViewX1 As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents SuperTabItem3 As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents rbn_CustomReport As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btn_GenerateCustomReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ButtonItem1 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem2 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents rbn_Auto As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btn_GenerateAutoReport As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents DoubleBufferedTableLayoutPanel1 As BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel
    Friend WithEvents btn_AddChapter As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents LabelX7 As DevComponents.DotNetBar.LabelX

End Class
