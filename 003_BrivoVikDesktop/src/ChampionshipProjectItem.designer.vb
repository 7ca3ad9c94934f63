<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChampionshipProjectItem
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
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.cmb_Protocol = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.GroupPanel1 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.dgv_ChampionshipFilterBlockStrings = New BrivoVik.Desktop.SimpleDGV()
        Me.dgv_ChampionshipFilterAllowStrings = New BrivoVik.Desktop.SimpleDGV()
        Me.chb_ChampionshipFilterEnabled = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.GroupPanel2 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.dgv_ConnectionInformation = New BrivoVik.Desktop.ConnectionInformationDGV()
        Me.dgv_Options = New BrivoVik.WinFormsControls.StringDictionaryDGV(Me.components)
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.btn_selectFTPPath = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupPanel3 = New DevComponents.DotNetBar.Controls.GroupPanel()
        Me.dgv_ChampionshipPoints = New BrivoVik.Desktop.ChampionshipPointsDGV(Me.components)
        Me.chb_FuelTyresInParallel = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.GroupPanel1.SuspendLayout()
        CType(Me.dgv_ChampionshipFilterBlockStrings, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgv_ChampionshipFilterAllowStrings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupPanel2.SuspendLayout()
        CType(Me.dgv_ConnectionInformation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgv_Options, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupPanel3.SuspendLayout()
        CType(Me.dgv_ChampionshipPoints, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmb_Protocol
        '
        Me.cmb_Protocol.DisplayMember = "Text"
        Me.cmb_Protocol.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_Protocol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Protocol.ForeColor = System.Drawing.Color.Black
        Me.cmb_Protocol.FormattingEnabled = True
        Me.cmb_Protocol.ItemHeight = 14
        Me.cmb_Protocol.Location = New System.Drawing.Point(166, 5)
        Me.cmb_Protocol.Name = "cmb_Protocol"
        Me.cmb_Protocol.Size = New System.Drawing.Size(203, 20)
        Me.cmb_Protocol.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_Protocol.TabIndex = 0
        '
        'GroupPanel1
        '
        Me.GroupPanel1.BackColor = System.Drawing.Color.White
        Me.GroupPanel1.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel1.Controls.Add(Me.dgv_ChampionshipFilterBlockStrings)
        Me.GroupPanel1.Controls.Add(Me.dgv_ChampionshipFilterAllowStrings)
        Me.GroupPanel1.Controls.Add(Me.chb_ChampionshipFilterEnabled)
        Me.GroupPanel1.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel1.Location = New System.Drawing.Point(3, 363)
        Me.GroupPanel1.Name = "GroupPanel1"
        Me.GroupPanel1.Size = New System.Drawing.Size(542, 214)
        '
        '
        '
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
        '
        '
        '
        Me.GroupPanel1.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.GroupPanel1.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.TabIndex = 1
        Me.GroupPanel1.Text = "Championship Filter"
        '
        'dgv_ChampionshipFilterBlockStrings
        '
        Me.dgv_ChampionshipFilterBlockStrings.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv_ChampionshipFilterBlockStrings.BackgroundColor = System.Drawing.Color.White
        Me.dgv_ChampionshipFilterBlockStrings.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ChampionshipFilterBlockStrings.DefaultCellStyle = DataGridViewCellStyle11
        Me.dgv_ChampionshipFilterBlockStrings.GridColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.dgv_ChampionshipFilterBlockStrings.Location = New System.Drawing.Point(277, 40)
        Me.dgv_ChampionshipFilterBlockStrings.Name = "dgv_ChampionshipFilterBlockStrings"
        Me.dgv_ChampionshipFilterBlockStrings.RowHeadersVisible = False
        Me.dgv_ChampionshipFilterBlockStrings.Size = New System.Drawing.Size(161, 145)
        Me.dgv_ChampionshipFilterBlockStrings.TabIndex = 2
        '
        'dgv_ChampionshipFilterAllowStrings
        '
        Me.dgv_ChampionshipFilterAllowStrings.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv_ChampionshipFilterAllowStrings.BackgroundColor = System.Drawing.Color.White
        Me.dgv_ChampionshipFilterAllowStrings.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ChampionshipFilterAllowStrings.DefaultCellStyle = DataGridViewCellStyle12
        Me.dgv_ChampionshipFilterAllowStrings.GridColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.dgv_ChampionshipFilterAllowStrings.Location = New System.Drawing.Point(100, 40)
        Me.dgv_ChampionshipFilterAllowStrings.Name = "dgv_ChampionshipFilterAllowStrings"
        Me.dgv_ChampionshipFilterAllowStrings.RowHeadersVisible = False
        Me.dgv_ChampionshipFilterAllowStrings.Size = New System.Drawing.Size(161, 145)
        Me.dgv_ChampionshipFilterAllowStrings.TabIndex = 1
        '
        'chb_ChampionshipFilterEnabled
        '
        Me.chb_ChampionshipFilterEnabled.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chb_ChampionshipFilterEnabled.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_ChampionshipFilterEnabled.Location = New System.Drawing.Point(185, 6)
        Me.chb_ChampionshipFilterEnabled.Name = "chb_ChampionshipFilterEnabled"
        Me.chb_ChampionshipFilterEnabled.Size = New System.Drawing.Size(166, 23)
        Me.chb_ChampionshipFilterEnabled.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.chb_ChampionshipFilterEnabled.TabIndex = 0
        Me.chb_ChampionshipFilterEnabled.Text = "Championship Filter Enabled"
        '
        'GroupPanel2
        '
        Me.GroupPanel2.BackColor = System.Drawing.Color.White
        Me.GroupPanel2.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel2.Controls.Add(Me.LabelX2)
        Me.GroupPanel2.Controls.Add(Me.dgv_ConnectionInformation)
        Me.GroupPanel2.Controls.Add(Me.dgv_Options)
        Me.GroupPanel2.Controls.Add(Me.LabelX1)
        Me.GroupPanel2.Controls.Add(Me.btn_selectFTPPath)
        Me.GroupPanel2.Controls.Add(Me.cmb_Protocol)
        Me.GroupPanel2.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel2.Location = New System.Drawing.Point(3, 3)
        Me.GroupPanel2.Name = "GroupPanel2"
        Me.GroupPanel2.Size = New System.Drawing.Size(542, 354)
        '
        '
        '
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
        '
        '
        '
        Me.GroupPanel2.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.GroupPanel2.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel2.TabIndex = 2
        Me.GroupPanel2.Text = "Protocol"
        '
        'LabelX2
        '
        Me.LabelX2.AutoSize = True
        Me.LabelX2.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(15, 169)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(92, 15)
        Me.LabelX2.TabIndex = 4
        Me.LabelX2.Text = "Additional Options"
        '
        'dgv_ConnectionInformation
        '
        Me.dgv_ConnectionInformation.AllowUserToAddRows = False
        Me.dgv_ConnectionInformation.AllowUserToDeleteRows = False
        Me.dgv_ConnectionInformation.AllowUserToResizeColumns = False
        Me.dgv_ConnectionInformation.BackgroundColor = System.Drawing.Color.White
        Me.dgv_ConnectionInformation.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv_ConnectionInformation.ColumnHeadersVisible = False
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ConnectionInformation.DefaultCellStyle = DataGridViewCellStyle9
        Me.dgv_ConnectionInformation.GridColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.dgv_ConnectionInformation.Location = New System.Drawing.Point(15, 34)
        Me.dgv_ConnectionInformation.Name = "dgv_ConnectionInformation"
        Me.dgv_ConnectionInformation.RowHeadersVisible = False
        Me.dgv_ConnectionInformation.Size = New System.Drawing.Size(503, 125)
        Me.dgv_ConnectionInformation.TabIndex = 3
        '
        'dgv_Options
        '
        Me.dgv_Options.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv_Options.BackgroundColor = System.Drawing.Color.White
        Me.dgv_Options.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(102, Byte), Integer))
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_Options.DefaultCellStyle = DataGridViewCellStyle10
        Me.dgv_Options.GridColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.dgv_Options.Location = New System.Drawing.Point(15, 190)
        Me.dgv_Options.Name = "dgv_Options"
        Me.dgv_Options.RowHeadersVisible = False
        Me.dgv_Options.Size = New System.Drawing.Size(503, 133)
        Me.dgv_Options.TabIndex = 2
        '
        'LabelX1
        '
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(114, 7)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(46, 15)
        Me.LabelX1.TabIndex = 1
        Me.LabelX1.Text = "Protocol:"
        '
        'btn_selectFTPPath
        '
        Me.btn_selectFTPPath.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_selectFTPPath.BackColor = System.Drawing.Color.Transparent
        Me.btn_selectFTPPath.Location = New System.Drawing.Point(185, 164)
        Me.btn_selectFTPPath.Name = "btn_selectFTPPath"
        Me.btn_selectFTPPath.Size = New System.Drawing.Size(166, 23)
        Me.btn_selectFTPPath.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_selectFTPPath.TabIndex = 0
        Me.btn_selectFTPPath.Text = "Select Directory"
        Me.btn_selectFTPPath.Visible = False
        Me.btn_selectFTPPath.Enabled = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel2, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupPanel3, 0, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(23, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 360.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 220.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(548, 856)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'GroupPanel3
        '
        Me.GroupPanel3.BackColor = System.Drawing.Color.White
        Me.GroupPanel3.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel3.Controls.Add(Me.dgv_ChampionshipPoints)
        Me.GroupPanel3.Controls.Add(Me.chb_FuelTyresInParallel)
        Me.GroupPanel3.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupPanel3.Location = New System.Drawing.Point(3, 583)
        Me.GroupPanel3.Name = "GroupPanel3"
        Me.GroupPanel3.Size = New System.Drawing.Size(542, 194)
        '
        '
        '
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
        '
        '
        '
        Me.GroupPanel3.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.GroupPanel3.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel3.TabIndex = 3
        Me.GroupPanel3.Text = "Championship Regulations"
        '
        'dgv_ChampionshipPoints
        '
        Me.dgv_ChampionshipPoints.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgv_ChampionshipPoints.BackgroundColor = System.Drawing.Color.White
        Me.dgv_ChampionshipPoints.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_ChampionshipPoints.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgv_ChampionshipPoints.GridColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.dgv_ChampionshipPoints.Location = New System.Drawing.Point(134, 33)
        Me.dgv_ChampionshipPoints.Name = "dgv_ChampionshipPoints"
        Me.dgv_ChampionshipPoints.RowHeadersVisible = False
        Me.dgv_ChampionshipPoints.Size = New System.Drawing.Size(268, 121)
        Me.dgv_ChampionshipPoints.TabIndex = 1
        '
        'chb_FuelTyresInParallel
        '
        Me.chb_FuelTyresInParallel.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chb_FuelTyresInParallel.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_FuelTyresInParallel.Location = New System.Drawing.Point(195, 12)
        Me.chb_FuelTyresInParallel.Name = "chb_FuelTyresInParallel"
        Me.chb_FuelTyresInParallel.Size = New System.Drawing.Size(147, 15)
        Me.chb_FuelTyresInParallel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.chb_FuelTyresInParallel.TabIndex = 0
        Me.chb_FuelTyresInParallel.Text = "Fuel and Tyres in Parallel"
        '
        'ChampionshipProjectItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "ChampionshipProjectItem"
        Me.Size = New System.Drawing.Size(596, 875)
        Me.GroupPanel1.ResumeLayout(False)
        CType(Me.dgv_ChampionshipFilterBlockStrings, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgv_ChampionshipFilterAllowStrings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupPanel2.ResumeLayout(False)
        Me.GroupPanel2.PerformLayout()
        CType(Me.dgv_ConnectionInformation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgv_Options, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupPanel3.ResumeLayout(False)
        CType(Me.dgv_ChampionshipPoints, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmb_Protocol As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents GroupPanel1 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents chb_ChampionshipFilterEnabled As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents dgv_ChampionshipFilterAllowStrings As SimpleDGV
    Friend WithEvents dgv_ChampionshipFilterBlockStrings As SimpleDGV
    Friend WithEvents GroupPanel2 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents dgv_Options As BrivoVik.WinFormsControls.StringDictionaryDGV
    Friend WithEvents dgv_ConnectionInformation As ConnectionInformationDGV
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents btn_selectFTPPath As DevComponents.DotNetBar.ButtonX
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents GroupPanel3 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents chb_FuelTyresInParallel As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents dgv_ChampionshipPoints As ChampionshipPointsDGV

End Class
