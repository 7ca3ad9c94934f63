Partial Class TrackProjectItem
    Inherits System.Windows.Forms.UserControl

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lbl_FuelOnlyCutoffTime = New System.Windows.Forms.Label()
        Me.tb_FuelOnlyCutoffTime = New System.Windows.Forms.TextBox()
        Me.chb_FuelOnlyCutoffTimeEnabled = New System.Windows.Forms.CheckBox()
        Me.dgv_ListOfGhostSectors = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.btn_AddGhostSector = New DevComponents.DotNetBar.ButtonX()
        Me.cmb_StartTimeLine = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.cmb_EndTimeLine = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.tb_NewGhostSectorName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cmb_ReconstructionSector = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.GroupPanel1 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.GroupPanelGhosts = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.GroupPanelTechnicalPitStops = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.GroupPanel2 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.GroupPanel3 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.tre_TrackSelection = New BrivoVik.Desktop.TrackContourSelectionTree(Me.components)
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.GroupPanel4 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.btn_AddNewPitTimeThreshold = New DevComponents.DotNetBar.ButtonX()
        Me.tb_YellowLapTimeThreshold = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tb_GreenLapTimeThreshold = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.tb_ClassName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.dgv_PitTimeThreshold = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.chb_PitstopDetection = New System.Windows.Forms.CheckBox()
        Me.grp_StrategyParameters = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupPanel6 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tb_ContinuousDrivingTime = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tb_TotalDrivingTime = New System.Windows.Forms.TextBox()
        Me.GroupPanel7 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.tb_PitLaneTime = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.tb_OutLapRatio = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.tb_InLapRatio = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.chb_AllowFirstLapAsBest = New System.Windows.Forms.CheckBox()
        Me.chb_PitNotAtStartFinish = New System.Windows.Forms.CheckBox()
        Me.tb_PitLaneDriveThroughTimeLoss = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.chb_UseDefaultMapAverageForExtrapolation = New System.Windows.Forms.CheckBox()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        CType(Me.dgv_ListOfGhostSectors, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupPanel1.SuspendLayout()
        Me.GroupPanel2.SuspendLayout()
        Me.GroupPanel3.SuspendLayout()
        CType(Me.tre_TrackSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupPanel4.SuspendLayout()
        CType(Me.dgv_PitTimeThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupPanel6.SuspendLayout()
        Me.GroupPanel7.SuspendLayout()
        Me.SuspendLayout()
        'lbl_FuelOnlyCutoffTime
        Me.lbl_FuelOnlyCutoffTime.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lbl_FuelOnlyCutoffTime.AutoSize = True
        Me.lbl_FuelOnlyCutoffTime.BackColor = System.Drawing.Color.Transparent
        Me.lbl_FuelOnlyCutoffTime.Location = New System.Drawing.Point(279, 15)
        Me.lbl_FuelOnlyCutoffTime.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbl_FuelOnlyCutoffTime.Name = "lbl_FuelOnlyCutoffTime"
        Me.lbl_FuelOnlyCutoffTime.Size = New System.Drawing.Size(143, 15)
        Me.lbl_FuelOnlyCutoffTime.TabIndex = 2
        Me.lbl_FuelOnlyCutoffTime.Text = "Fuel only stop cutoff time"
        'tb_FuelOnlyCutoffTime
        Me.tb_FuelOnlyCutoffTime.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_FuelOnlyCutoffTime.Location = New System.Drawing.Point(431, 12)
        Me.tb_FuelOnlyCutoffTime.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_FuelOnlyCutoffTime.Name = "tb_FuelOnlyCutoffTime"
        Me.tb_FuelOnlyCutoffTime.Size = New System.Drawing.Size(54, 23)
        Me.tb_FuelOnlyCutoffTime.TabIndex = 3
        'chb_FuelOnlyCutoffTimeEnabled
        Me.chb_FuelOnlyCutoffTimeEnabled.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chb_FuelOnlyCutoffTimeEnabled.AutoSize = True
        Me.chb_FuelOnlyCutoffTimeEnabled.BackColor = System.Drawing.Color.Transparent
        Me.chb_FuelOnlyCutoffTimeEnabled.Location = New System.Drawing.Point(105, 14)
        Me.chb_FuelOnlyCutoffTimeEnabled.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chb_FuelOnlyCutoffTimeEnabled.Name = "chb_FuelOnlyCutoffTimeEnabled"
        Me.chb_FuelOnlyCutoffTimeEnabled.Size = New System.Drawing.Size(158, 19)
        Me.chb_FuelOnlyCutoffTimeEnabled.TabIndex = 4
        Me.chb_FuelOnlyCutoffTimeEnabled.Text = "Fuel Only Cutoff Enabled"
        Me.chb_FuelOnlyCutoffTimeEnabled.UseVisualStyleBackColor = False
        'dgv_ListOfGhostSectors
        Me.dgv_ListOfGhostSectors.AllowUserToAddRows = False
        Me.dgv_ListOfGhostSectors.AllowUserToDeleteRows = False
        Me.dgv_ListOfGhostSectors.AllowUserToResizeColumns = False
        Me.dgv_ListOfGhostSectors.AllowUserToResizeRows = False
        Me.dgv_ListOfGhostSectors.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.dgv_ListOfGhostSectors.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv_ListOfGhostSectors.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ListOfGhostSectors.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv_ListOfGhostSectors.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv_ListOfGhostSectors.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgv_ListOfGhostSectors.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgv_ListOfGhostSectors.EnableHeadersVisualStyles = False
        Me.dgv_ListOfGhostSectors.GridColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.dgv_ListOfGhostSectors.Location = New System.Drawing.Point(1, 3)
        Me.dgv_ListOfGhostSectors.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dgv_ListOfGhostSectors.Name = "dgv_ListOfGhostSectors"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ListOfGhostSectors.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgv_ListOfGhostSectors.RowHeadersVisible = False
        Me.dgv_ListOfGhostSectors.Size = New System.Drawing.Size(572, 173)
        Me.dgv_ListOfGhostSectors.TabIndex = 6
        'btn_AddGhostSector
        Me.btn_AddGhostSector.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_AddGhostSector.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_AddGhostSector.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_AddGhostSector.Location = New System.Drawing.Point(474, 213)
        Me.btn_AddGhostSector.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btn_AddGhostSector.Name = "btn_AddGhostSector"
        Me.btn_AddGhostSector.Size = New System.Drawing.Size(99, 23)
        Me.btn_AddGhostSector.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_AddGhostSector.TabIndex = 7
        Me.btn_AddGhostSector.Text = "Add new"
        'cmb_StartTimeLine
        Me.cmb_StartTimeLine.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmb_StartTimeLine.DisplayMember = "Text"
        Me.cmb_StartTimeLine.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_StartTimeLine.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmb_StartTimeLine.ForeColor = System.Drawing.Color.Black
        Me.cmb_StartTimeLine.FormattingEnabled = True
        Me.cmb_StartTimeLine.ItemHeight = 14
        Me.cmb_StartTimeLine.Location = New System.Drawing.Point(146, 183)
        Me.cmb_StartTimeLine.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmb_StartTimeLine.Name = "cmb_StartTimeLine"
        Me.cmb_StartTimeLine.Size = New System.Drawing.Size(137, 20)
        Me.cmb_StartTimeLine.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_StartTimeLine.TabIndex = 8
        'cmb_EndTimeLine
        Me.cmb_EndTimeLine.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmb_EndTimeLine.DisplayMember = "Text"
        Me.cmb_EndTimeLine.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_EndTimeLine.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmb_EndTimeLine.ForeColor = System.Drawing.Color.Black
        Me.cmb_EndTimeLine.FormattingEnabled = True
        Me.cmb_EndTimeLine.ItemHeight = 14
        Me.cmb_EndTimeLine.Location = New System.Drawing.Point(291, 183)
        Me.cmb_EndTimeLine.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmb_EndTimeLine.Name = "cmb_EndTimeLine"
        Me.cmb_EndTimeLine.Size = New System.Drawing.Size(137, 20)
        Me.cmb_EndTimeLine.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_EndTimeLine.TabIndex = 9
        'tb_NewGhostSectorName
        Me.tb_NewGhostSectorName.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_NewGhostSectorName.BackColor = System.Drawing.Color.White
        Me.tb_NewGhostSectorName.Border.Class = "TextBoxBorder"
        Me.tb_NewGhostSectorName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_NewGhostSectorName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_NewGhostSectorName.ForeColor = System.Drawing.Color.Black
        Me.tb_NewGhostSectorName.Location = New System.Drawing.Point(1, 183)
        Me.tb_NewGhostSectorName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_NewGhostSectorName.Name = "tb_NewGhostSectorName"
        Me.tb_NewGhostSectorName.Size = New System.Drawing.Size(138, 23)
        Me.tb_NewGhostSectorName.TabIndex = 10
        'cmb_ReconstructionSector
        Me.cmb_ReconstructionSector.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmb_ReconstructionSector.DisplayMember = "Text"
        Me.cmb_ReconstructionSector.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_ReconstructionSector.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmb_ReconstructionSector.ForeColor = System.Drawing.Color.Black
        Me.cmb_ReconstructionSector.FormattingEnabled = True
        Me.cmb_ReconstructionSector.ItemHeight = 14
        Me.cmb_ReconstructionSector.Location = New System.Drawing.Point(435, 183)
        Me.cmb_ReconstructionSector.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmb_ReconstructionSector.Name = "cmb_ReconstructionSector"
        Me.cmb_ReconstructionSector.Size = New System.Drawing.Size(137, 20)
        Me.cmb_ReconstructionSector.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_ReconstructionSector.TabIndex = 12
        'GroupPanel1
        Me.GroupPanel1.BackColor = System.Drawing.Color.White
        Me.GroupPanel1.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel1.Controls.Add(Me.chb_FuelOnlyCutoffTimeEnabled)
        Me.GroupPanel1.Controls.Add(Me.lbl_FuelOnlyCutoffTime)
        Me.GroupPanel1.Controls.Add(Me.tb_FuelOnlyCutoffTime)
        Me.GroupPanel1.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel1.Location = New System.Drawing.Point(289, 234)
        Me.GroupPanel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanel1.Name = "GroupPanel1"
        Me.GroupPanel1.Size = New System.Drawing.Size(599, 63)
        Me.GroupPanel1.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel1.Style.BackColorGradientAngle = 90
        Me.GroupPanel1.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel1.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderBottomWidth = 1
        Me.GroupPanel1.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel1.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderLeftWidth = 1
        Me.GroupPanel1.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderRightWidth = 1
        Me.GroupPanel1.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderTopWidth = 1
        Me.GroupPanel1.Style.CornerDiameter = 4
        Me.GroupPanel1.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel1.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel1.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel1.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel1.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.TabIndex = 15
        Me.GroupPanel1.Text = "Fuel Only"
        'GroupPanelGhosts
        Me.GroupPanelGhosts.BackColor = System.Drawing.Color.White
        Me.GroupPanelGhosts.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanelGhosts.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanelGhosts.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanelGhosts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanelGhosts.Location = New System.Drawing.Point(289, 2215)
        Me.GroupPanelGhosts.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanelGhosts.Name = "GroupPanelGhosts"
        Me.GroupPanelGhosts.Size = New System.Drawing.Size(599, 63)
        Me.GroupPanelGhosts.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanelGhosts.Style.BackColorGradientAngle = 90
        Me.GroupPanelGhosts.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanelGhosts.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelGhosts.Style.BorderBottomWidth = 1
        Me.GroupPanelGhosts.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanelGhosts.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelGhosts.Style.BorderLeftWidth = 1
        Me.GroupPanelGhosts.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelGhosts.Style.BorderRightWidth = 1
        Me.GroupPanelGhosts.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelGhosts.Style.BorderTopWidth = 1
        Me.GroupPanelGhosts.Style.CornerDiameter = 4
        Me.GroupPanelGhosts.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanelGhosts.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanelGhosts.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanelGhosts.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanelGhosts.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanelGhosts.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanelGhosts.TabIndex = 15
        Me.GroupPanelGhosts.Text = "Custom Ghosts"
        'GroupPanelTechnicalPitStops
        Me.GroupPanelTechnicalPitStops.BackColor = System.Drawing.Color.White
        Me.GroupPanelTechnicalPitStops.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanelTechnicalPitStops.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanelTechnicalPitStops.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanelTechnicalPitStops.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanelTechnicalPitStops.Location = New System.Drawing.Point(289, 2278)
        Me.GroupPanelTechnicalPitStops.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanelTechnicalPitStops.Name = "GroupPanelTechnicalPitStops"
        Me.GroupPanelTechnicalPitStops.Size = New System.Drawing.Size(599, 30)
        Me.GroupPanelTechnicalPitStops.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanelTechnicalPitStops.Style.BackColorGradientAngle = 90
        Me.GroupPanelTechnicalPitStops.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanelTechnicalPitStops.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelTechnicalPitStops.Style.BorderBottomWidth = 1
        Me.GroupPanelTechnicalPitStops.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanelTechnicalPitStops.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelTechnicalPitStops.Style.BorderLeftWidth = 1
        Me.GroupPanelTechnicalPitStops.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelTechnicalPitStops.Style.BorderRightWidth = 1
        Me.GroupPanelTechnicalPitStops.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanelTechnicalPitStops.Style.BorderTopWidth = 1
        Me.GroupPanelTechnicalPitStops.Style.CornerDiameter = 4
        Me.GroupPanelTechnicalPitStops.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanelTechnicalPitStops.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanelTechnicalPitStops.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanelTechnicalPitStops.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanelTechnicalPitStops.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanelTechnicalPitStops.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanelTechnicalPitStops.TabIndex = 16
        Me.GroupPanelTechnicalPitStops.Text = "Technical Pit Stop"
        'GroupPanel2
        Me.GroupPanel2.BackColor = System.Drawing.Color.White
        Me.GroupPanel2.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel2.Controls.Add(Me.dgv_ListOfGhostSectors)
        Me.GroupPanel2.Controls.Add(Me.btn_AddGhostSector)
        Me.GroupPanel2.Controls.Add(Me.cmb_StartTimeLine)
        Me.GroupPanel2.Controls.Add(Me.cmb_ReconstructionSector)
        Me.GroupPanel2.Controls.Add(Me.cmb_EndTimeLine)
        Me.GroupPanel2.Controls.Add(Me.tb_NewGhostSectorName)
        Me.GroupPanel2.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel2.Location = New System.Drawing.Point(306, 1681)
        Me.GroupPanel2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanel2.Name = "GroupPanel2"
        Me.GroupPanel2.Size = New System.Drawing.Size(600, 273)
        Me.GroupPanel2.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel2.Style.BackColorGradientAngle = 90
        Me.GroupPanel2.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel2.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel2.Style.BorderBottomWidth = 1
        Me.GroupPanel2.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel2.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel2.Style.BorderLeftWidth = 1
        Me.GroupPanel2.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel2.Style.BorderRightWidth = 1
        Me.GroupPanel2.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel2.Style.BorderTopWidth = 1
        Me.GroupPanel2.Style.CornerDiameter = 4
        Me.GroupPanel2.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel2.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel2.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel2.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel2.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel2.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel2.TabIndex = 16
        Me.GroupPanel2.Text = "Ghost Sectors"
        Me.GroupPanel2.Visible = False
        'GroupPanel3
        Me.GroupPanel3.BackColor = System.Drawing.Color.White
        Me.GroupPanel3.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel3.Controls.Add(Me.tre_TrackSelection)
        Me.GroupPanel3.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel3.Location = New System.Drawing.Point(289, 3)
        Me.GroupPanel3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanel3.Name = "GroupPanel3"
        Me.GroupPanel3.Size = New System.Drawing.Size(599, 225)
        Me.GroupPanel3.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel3.Style.BackColorGradientAngle = 90
        Me.GroupPanel3.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel3.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel3.Style.BorderBottomWidth = 1
        Me.GroupPanel3.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel3.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel3.Style.BorderLeftWidth = 1
        Me.GroupPanel3.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel3.Style.BorderRightWidth = 1
        Me.GroupPanel3.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel3.Style.BorderTopWidth = 1
        Me.GroupPanel3.Style.CornerDiameter = 4
        Me.GroupPanel3.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel3.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel3.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel3.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel3.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel3.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel3.TabIndex = 17
        Me.GroupPanel3.Text = "Track Contours"
        'tre_TrackSelection
        Me.tre_TrackSelection.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tre_TrackSelection.AllowDrop = True
        Me.tre_TrackSelection.BackColor = System.Drawing.SystemColors.Window
        Me.tre_TrackSelection.BackgroundStyle.Class = "TreeBorderKey"
        Me.tre_TrackSelection.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tre_TrackSelection.ExpandButtonType = DevComponents.AdvTree.eExpandButtonType.Triangle
        Me.tre_TrackSelection.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tre_TrackSelection.Location = New System.Drawing.Point(125, 3)
        Me.tre_TrackSelection.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tre_TrackSelection.Name = "tre_TrackSelection"
        Me.tre_TrackSelection.NodesConnector = Me.NodeConnector1
        Me.tre_TrackSelection.NodeStyle = Me.ElementStyle1
        Me.tre_TrackSelection.PathSeparator = ";"
        Me.tre_TrackSelection.Size = New System.Drawing.Size(343, 193)
        Me.tre_TrackSelection.Styles.Add(Me.ElementStyle1)
        Me.tre_TrackSelection.TabIndex = 0
        Me.tre_TrackSelection.Text = "TrackContourSelectionTree1"
        'NodeConnector1
        Me.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText
        'ElementStyle1
        Me.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        'GroupPanel4
        Me.GroupPanel4.BackColor = System.Drawing.Color.White
        Me.GroupPanel4.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel4.Controls.Add(Me.btn_AddNewPitTimeThreshold)
        Me.GroupPanel4.Controls.Add(Me.tb_YellowLapTimeThreshold)
        Me.GroupPanel4.Controls.Add(Me.tb_GreenLapTimeThreshold)
        Me.GroupPanel4.Controls.Add(Me.tb_ClassName)
        Me.GroupPanel4.Controls.Add(Me.dgv_PitTimeThreshold)
        Me.GroupPanel4.Controls.Add(Me.chb_PitstopDetection)
        Me.GroupPanel4.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel4.Location = New System.Drawing.Point(306, 303)
        Me.GroupPanel4.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanel4.Name = "GroupPanel4"
        Me.GroupPanel4.Size = New System.Drawing.Size(600, 249)
        Me.GroupPanel4.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel4.Style.BackColorGradientAngle = 90
        Me.GroupPanel4.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel4.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel4.Style.BorderBottomWidth = 1
        Me.GroupPanel4.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel4.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel4.Style.BorderLeftWidth = 1
        Me.GroupPanel4.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel4.Style.BorderRightWidth = 1
        Me.GroupPanel4.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel4.Style.BorderTopWidth = 1
        Me.GroupPanel4.Style.CornerDiameter = 4
        Me.GroupPanel4.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel4.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel4.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel4.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel4.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel4.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel4.TabIndex = 17
        Me.GroupPanel4.Text = "Pit Stop Detection"
        Me.GroupPanel4.Visible = False
        'btn_AddNewPitTimeThreshold
        Me.btn_AddNewPitTimeThreshold.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_AddNewPitTimeThreshold.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_AddNewPitTimeThreshold.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_AddNewPitTimeThreshold.Location = New System.Drawing.Point(411, 197)
        Me.btn_AddNewPitTimeThreshold.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btn_AddNewPitTimeThreshold.Name = "btn_AddNewPitTimeThreshold"
        Me.btn_AddNewPitTimeThreshold.Size = New System.Drawing.Size(90, 23)
        Me.btn_AddNewPitTimeThreshold.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_AddNewPitTimeThreshold.TabIndex = 14
        Me.btn_AddNewPitTimeThreshold.Text = "Add new"
        'tb_YellowLapTimeThreshold
        Me.tb_YellowLapTimeThreshold.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_YellowLapTimeThreshold.BackColor = System.Drawing.Color.White
        Me.tb_YellowLapTimeThreshold.Border.Class = "TextBoxBorder"
        Me.tb_YellowLapTimeThreshold.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_YellowLapTimeThreshold.DisabledBackColor = System.Drawing.Color.White
        Me.tb_YellowLapTimeThreshold.ForeColor = System.Drawing.Color.Black
        Me.tb_YellowLapTimeThreshold.Location = New System.Drawing.Point(363, 167)
        Me.tb_YellowLapTimeThreshold.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_YellowLapTimeThreshold.Name = "tb_YellowLapTimeThreshold"
        Me.tb_YellowLapTimeThreshold.Size = New System.Drawing.Size(138, 23)
        Me.tb_YellowLapTimeThreshold.TabIndex = 13
        'tb_GreenLapTimeThreshold
        Me.tb_GreenLapTimeThreshold.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_GreenLapTimeThreshold.BackColor = System.Drawing.Color.White
        Me.tb_GreenLapTimeThreshold.Border.Class = "TextBoxBorder"
        Me.tb_GreenLapTimeThreshold.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_GreenLapTimeThreshold.DisabledBackColor = System.Drawing.Color.White
        Me.tb_GreenLapTimeThreshold.ForeColor = System.Drawing.Color.Black
        Me.tb_GreenLapTimeThreshold.Location = New System.Drawing.Point(218, 167)
        Me.tb_GreenLapTimeThreshold.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_GreenLapTimeThreshold.Name = "tb_GreenLapTimeThreshold"
        Me.tb_GreenLapTimeThreshold.Size = New System.Drawing.Size(138, 23)
        Me.tb_GreenLapTimeThreshold.TabIndex = 12
        'tb_ClassName
        Me.tb_ClassName.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_ClassName.BackColor = System.Drawing.Color.White
        Me.tb_ClassName.Border.Class = "TextBoxBorder"
        Me.tb_ClassName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_ClassName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_ClassName.ForeColor = System.Drawing.Color.Black
        Me.tb_ClassName.Location = New System.Drawing.Point(74, 167)
        Me.tb_ClassName.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_ClassName.Name = "tb_ClassName"
        Me.tb_ClassName.Size = New System.Drawing.Size(138, 23)
        Me.tb_ClassName.TabIndex = 11
        'dgv_PitTimeThreshold
        Me.dgv_PitTimeThreshold.AllowUserToAddRows = False
        Me.dgv_PitTimeThreshold.AllowUserToDeleteRows = False
        Me.dgv_PitTimeThreshold.AllowUserToResizeColumns = False
        Me.dgv_PitTimeThreshold.AllowUserToResizeRows = False
        Me.dgv_PitTimeThreshold.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.dgv_PitTimeThreshold.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv_PitTimeThreshold.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_PitTimeThreshold.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgv_PitTimeThreshold.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv_PitTimeThreshold.DefaultCellStyle = DataGridViewCellStyle5
        Me.dgv_PitTimeThreshold.EnableHeadersVisualStyles = False
        Me.dgv_PitTimeThreshold.GridColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(215, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.dgv_PitTimeThreshold.Location = New System.Drawing.Point(74, 40)
        Me.dgv_PitTimeThreshold.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dgv_PitTimeThreshold.Name = "dgv_PitTimeThreshold"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_PitTimeThreshold.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.dgv_PitTimeThreshold.RowHeadersVisible = False
        Me.dgv_PitTimeThreshold.Size = New System.Drawing.Size(427, 120)
        Me.dgv_PitTimeThreshold.TabIndex = 7
        'chb_PitstopDetection
        Me.chb_PitstopDetection.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chb_PitstopDetection.AutoSize = True
        Me.chb_PitstopDetection.BackColor = System.Drawing.Color.Transparent
        Me.chb_PitstopDetection.Location = New System.Drawing.Point(197, 10)
        Me.chb_PitstopDetection.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chb_PitstopDetection.Name = "chb_PitstopDetection"
        Me.chb_PitstopDetection.Size = New System.Drawing.Size(166, 19)
        Me.chb_PitstopDetection.TabIndex = 5
        Me.chb_PitstopDetection.Text = "Pit Stop Detection Enabled"
        Me.chb_PitstopDetection.UseVisualStyleBackColor = False
        'grp_StrategyParameters
        Me.grp_StrategyParameters.BackColor = System.Drawing.Color.White
        Me.grp_StrategyParameters.CanvasColor = System.Drawing.SystemColors.Control
        Me.grp_StrategyParameters.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.grp_StrategyParameters.DisabledBackColor = System.Drawing.Color.Empty
        Me.grp_StrategyParameters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grp_StrategyParameters.Location = New System.Drawing.Point(289, 559)
        Me.grp_StrategyParameters.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grp_StrategyParameters.Name = "grp_StrategyParameters"
        Me.grp_StrategyParameters.Size = New System.Drawing.Size(599, 1024)
        Me.grp_StrategyParameters.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.grp_StrategyParameters.Style.BackColorGradientAngle = 90
        Me.grp_StrategyParameters.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.grp_StrategyParameters.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.grp_StrategyParameters.Style.BorderBottomWidth = 1
        Me.grp_StrategyParameters.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.grp_StrategyParameters.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.grp_StrategyParameters.Style.BorderLeftWidth = 1
        Me.grp_StrategyParameters.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.grp_StrategyParameters.Style.BorderRightWidth = 1
        Me.grp_StrategyParameters.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.grp_StrategyParameters.Style.BorderTopWidth = 1
        Me.grp_StrategyParameters.Style.CornerDiameter = 4
        Me.grp_StrategyParameters.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.grp_StrategyParameters.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.grp_StrategyParameters.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.grp_StrategyParameters.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.grp_StrategyParameters.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.grp_StrategyParameters.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.grp_StrategyParameters.TabIndex = 18
        Me.grp_StrategyParameters.Text = "Strategy Parameters"
        'Panel1
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1178, 2222)
        Me.Panel1.TabIndex = 23
        'TableLayoutPanel1
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 607.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel3, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel1, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel4, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel2, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.grp_StrategyParameters, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel6, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel7, 1, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanelGhosts, 1, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanelTechnicalPitStops, 1, 10)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 10
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 231.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 69.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 256.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 1030.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 91.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 280.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 255.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 1.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 300.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 1.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1178, 2222)
        Me.TableLayoutPanel1.TabIndex = 18
        'GroupPanel6
        Me.GroupPanel6.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel6.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel6.Controls.Add(Me.Label2)
        Me.GroupPanel6.Controls.Add(Me.tb_ContinuousDrivingTime)
        Me.GroupPanel6.Controls.Add(Me.Label1)
        Me.GroupPanel6.Controls.Add(Me.tb_TotalDrivingTime)
        Me.GroupPanel6.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel6.Location = New System.Drawing.Point(289, 1589)
        Me.GroupPanel6.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanel6.Name = "GroupPanel6"
        Me.GroupPanel6.Size = New System.Drawing.Size(599, 85)
        Me.GroupPanel6.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel6.Style.BackColorGradientAngle = 90
        Me.GroupPanel6.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel6.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel6.Style.BorderBottomWidth = 1
        Me.GroupPanel6.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel6.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel6.Style.BorderLeftWidth = 1
        Me.GroupPanel6.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel6.Style.BorderRightWidth = 1
        Me.GroupPanel6.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel6.Style.BorderTopWidth = 1
        Me.GroupPanel6.Style.CornerDiameter = 4
        Me.GroupPanel6.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel6.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel6.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel6.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel6.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel6.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel6.TabIndex = 19
        Me.GroupPanel6.Text = "Maximum Driving Time Rules"
        'Label2
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(279, 15)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(174, 15)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Continuous Driving Time (min):"
        'tb_ContinuousDrivingTime
        Me.tb_ContinuousDrivingTime.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_ContinuousDrivingTime.Location = New System.Drawing.Point(471, 12)
        Me.tb_ContinuousDrivingTime.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_ContinuousDrivingTime.Name = "tb_ContinuousDrivingTime"
        Me.tb_ContinuousDrivingTime.Size = New System.Drawing.Size(54, 23)
        Me.tb_ContinuousDrivingTime.TabIndex = 7
        'Label1
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(51, 15)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(137, 15)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Total Driving Time (min):"
        'tb_TotalDrivingTime
        Me.tb_TotalDrivingTime.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tb_TotalDrivingTime.Location = New System.Drawing.Point(210, 12)
        Me.tb_TotalDrivingTime.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_TotalDrivingTime.Name = "tb_TotalDrivingTime"
        Me.tb_TotalDrivingTime.Size = New System.Drawing.Size(54, 23)
        Me.tb_TotalDrivingTime.TabIndex = 5
        'GroupPanel7
        Me.GroupPanel7.BackColor = System.Drawing.Color.White
        Me.GroupPanel7.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel7.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel7.Controls.Add(Me.tb_PitLaneTime)
        Me.GroupPanel7.Controls.Add(Me.LabelX4)
        Me.GroupPanel7.Controls.Add(Me.tb_OutLapRatio)
        Me.GroupPanel7.Controls.Add(Me.LabelX3)
        Me.GroupPanel7.Controls.Add(Me.tb_InLapRatio)
        Me.GroupPanel7.Controls.Add(Me.LabelX2)
        Me.GroupPanel7.Controls.Add(Me.chb_AllowFirstLapAsBest)
        Me.GroupPanel7.Controls.Add(Me.chb_PitNotAtStartFinish)
        Me.GroupPanel7.Controls.Add(Me.tb_PitLaneDriveThroughTimeLoss)
        Me.GroupPanel7.Controls.Add(Me.chb_UseDefaultMapAverageForExtrapolation)
        Me.GroupPanel7.Controls.Add(Me.LabelX1)
        Me.GroupPanel7.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel7.Location = New System.Drawing.Point(289, 1960)
        Me.GroupPanel7.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupPanel7.Name = "GroupPanel7"
        Me.GroupPanel7.Size = New System.Drawing.Size(599, 249)
        Me.GroupPanel7.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel7.Style.BackColorGradientAngle = 90
        Me.GroupPanel7.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel7.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel7.Style.BorderBottomWidth = 1
        Me.GroupPanel7.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel7.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel7.Style.BorderLeftWidth = 1
        Me.GroupPanel7.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel7.Style.BorderRightWidth = 1
        Me.GroupPanel7.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel7.Style.BorderTopWidth = 1
        Me.GroupPanel7.Style.CornerDiameter = 4
        Me.GroupPanel7.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel7.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel7.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel7.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel7.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel7.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel7.TabIndex = 20
        Me.GroupPanel7.Text = "Track Parameters"
        'tb_PitLaneTime
        Me.tb_PitLaneTime.Border.Class = "TextBoxBorder"
        Me.tb_PitLaneTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_PitLaneTime.Location = New System.Drawing.Point(303, 46)
        Me.tb_PitLaneTime.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_PitLaneTime.Name = "tb_PitLaneTime"
        Me.tb_PitLaneTime.PreventEnterBeep = True
        Me.tb_PitLaneTime.Size = New System.Drawing.Size(65, 23)
        Me.tb_PitLaneTime.TabIndex = 12
        'LabelX4
        Me.LabelX4.AutoSize = True
        Me.LabelX4.BackColor = System.Drawing.Color.Transparent
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Location = New System.Drawing.Point(90, 47)
        Me.LabelX4.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(198, 18)
        Me.LabelX4.TabIndex = 11
        Me.LabelX4.Text = "Pit Lane Stop && Go Time [seconds]:"
        'tb_OutLapRatio
        Me.tb_OutLapRatio.Border.Class = "TextBoxBorder"
        Me.tb_OutLapRatio.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_OutLapRatio.Location = New System.Drawing.Point(303, 163)
        Me.tb_OutLapRatio.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_OutLapRatio.Name = "tb_OutLapRatio"
        Me.tb_OutLapRatio.PreventEnterBeep = True
        Me.tb_OutLapRatio.Size = New System.Drawing.Size(65, 23)
        Me.tb_OutLapRatio.TabIndex = 10
        'LabelX3
        Me.LabelX3.AutoSize = True
        Me.LabelX3.BackColor = System.Drawing.Color.Transparent
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Location = New System.Drawing.Point(211, 164)
        Me.LabelX3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(78, 18)
        Me.LabelX3.TabIndex = 9
        Me.LabelX3.Text = "Out Lap Ratio:"
        'tb_InLapRatio
        Me.tb_InLapRatio.Border.Class = "TextBoxBorder"
        Me.tb_InLapRatio.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_InLapRatio.Location = New System.Drawing.Point(303, 133)
        Me.tb_InLapRatio.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_InLapRatio.Name = "tb_InLapRatio"
        Me.tb_InLapRatio.PreventEnterBeep = True
        Me.tb_InLapRatio.Size = New System.Drawing.Size(65, 23)
        Me.tb_InLapRatio.TabIndex = 8
        'LabelX2
        Me.LabelX2.AutoSize = True
        Me.LabelX2.BackColor = System.Drawing.Color.Transparent
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(220, 134)
        Me.LabelX2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(68, 18)
        Me.LabelX2.TabIndex = 7
        Me.LabelX2.Text = "In Lap Ratio:"
        'chb_AllowFirstLapAsBest
        Me.chb_AllowFirstLapAsBest.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chb_AllowFirstLapAsBest.AutoSize = True
        Me.chb_AllowFirstLapAsBest.BackColor = System.Drawing.Color.Transparent
        Me.chb_AllowFirstLapAsBest.Location = New System.Drawing.Point(209, 106)
        Me.chb_AllowFirstLapAsBest.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chb_AllowFirstLapAsBest.Name = "chb_AllowFirstLapAsBest"
        Me.chb_AllowFirstLapAsBest.Size = New System.Drawing.Size(137, 19)
        Me.chb_AllowFirstLapAsBest.TabIndex = 6
        Me.chb_AllowFirstLapAsBest.Text = "Allow first lap as best"
        Me.chb_AllowFirstLapAsBest.UseVisualStyleBackColor = False
        'chb_PitNotAtStartFinish
        Me.chb_PitNotAtStartFinish.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chb_PitNotAtStartFinish.AutoSize = True
        Me.chb_PitNotAtStartFinish.BackColor = System.Drawing.Color.Transparent
        Me.chb_PitNotAtStartFinish.Location = New System.Drawing.Point(209, 80)
        Me.chb_PitNotAtStartFinish.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chb_PitNotAtStartFinish.Name = "chb_PitNotAtStartFinish"
        Me.chb_PitNotAtStartFinish.Size = New System.Drawing.Size(132, 19)
        Me.chb_PitNotAtStartFinish.TabIndex = 5
        Me.chb_PitNotAtStartFinish.Text = "Pit not at start finish"
        Me.chb_PitNotAtStartFinish.UseVisualStyleBackColor = False
        'tb_PitLaneDriveThroughTimeLoss
        Me.tb_PitLaneDriveThroughTimeLoss.Border.Class = "TextBoxBorder"
        Me.tb_PitLaneDriveThroughTimeLoss.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_PitLaneDriveThroughTimeLoss.Location = New System.Drawing.Point(303, 16)
        Me.tb_PitLaneDriveThroughTimeLoss.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tb_PitLaneDriveThroughTimeLoss.Name = "tb_PitLaneDriveThroughTimeLoss"
        Me.tb_PitLaneDriveThroughTimeLoss.PreventEnterBeep = True
        Me.tb_PitLaneDriveThroughTimeLoss.Size = New System.Drawing.Size(65, 23)
        Me.tb_PitLaneDriveThroughTimeLoss.TabIndex = 1
        'chb_UseDefaultMapAverageForExtrapolation
        Me.chb_UseDefaultMapAverageForExtrapolation.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.chb_UseDefaultMapAverageForExtrapolation.AutoSize = True
        Me.chb_UseDefaultMapAverageForExtrapolation.BackColor = System.Drawing.Color.Transparent
        Me.chb_UseDefaultMapAverageForExtrapolation.Location = New System.Drawing.Point(209, 195)
        Me.chb_UseDefaultMapAverageForExtrapolation.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chb_UseDefaultMapAverageForExtrapolation.Name = "chb_UseDefaultMapAverageForExtrapolation"
        Me.chb_UseDefaultMapAverageForExtrapolation.Size = New System.Drawing.Size(252, 19)
        Me.chb_UseDefaultMapAverageForExtrapolation.TabIndex = 6
        Me.chb_UseDefaultMapAverageForExtrapolation.Text = "Use Default Map Average For Extrapolation"
        Me.chb_UseDefaultMapAverageForExtrapolation.UseVisualStyleBackColor = False
        'LabelX1
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(124, 17)
        Me.LabelX1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(167, 18)
        Me.LabelX1.TabIndex = 0
        Me.LabelX1.Text = "Stop && Go Pit Loss [seconds]:"
        'TrackProjectItem
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Panel1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "TrackProjectItem"
        Me.Size = New System.Drawing.Size(1178, 2633)
        CType(Me.dgv_ListOfGhostSectors, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupPanel1.ResumeLayout(False)
        Me.GroupPanel1.PerformLayout()
        Me.GroupPanel2.ResumeLayout(False)
        Me.GroupPanel3.ResumeLayout(False)
        CType(Me.tre_TrackSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupPanel4.ResumeLayout(False)
        Me.GroupPanel4.PerformLayout()
        CType(Me.dgv_PitTimeThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupPanel6.ResumeLayout(False)
        Me.GroupPanel6.PerformLayout()
        Me.GroupPanel7.ResumeLayout(False)
        Me.GroupPanel7.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
