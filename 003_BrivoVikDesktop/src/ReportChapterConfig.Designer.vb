<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportChapterConfig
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_ChapterName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.btn_MoveUp = New DevComponents.DotNetBar.ButtonX()
        Me.tre_CarSelection2 = New DevComponents.AdvTree.AdvTree()
        Me.Node1 = New DevComponents.AdvTree.Node()
        Me.NodeConnector2 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle2 = New DevComponents.DotNetBar.ElementStyle()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.tb_FocusCars = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cmb_ReportStructure = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.btn_CopyCarSelection = New DevComponents.DotNetBar.ButtonX()
        Me.btn_MoveDown = New DevComponents.DotNetBar.ButtonX()
        Me.btn_DeleteChapter = New DevComponents.DotNetBar.ButtonX()
        Me.chb_IncludeChapter = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lbl_ChapterName = New DevComponents.DotNetBar.LabelX()
        Me.tre_SessionSelection = New DevComponents.AdvTree.AdvTree()
        Me.Node2 = New DevComponents.AdvTree.Node()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.tre_CarSelection2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tre_SessionSelection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 34.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.tb_ChapterName, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX5, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_MoveUp, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tre_CarSelection2, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX1, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX2, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX3, 2, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX4, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_FocusCars, 2, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.cmb_ReportStructure, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_CopyCarSelection, 2, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_MoveDown, 3, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_DeleteChapter, 3, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.chb_IncludeChapter, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_ChapterName, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tre_SessionSelection, 1, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 10
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(779, 500)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'tb_ChapterName
        '
        Me.tb_ChapterName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_ChapterName.Border.Class = "TextBoxBorder"
        Me.tb_ChapterName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_ChapterName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_ChapterName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ChapterName.ForeColor = System.Drawing.Color.Black
        Me.tb_ChapterName.Location = New System.Drawing.Point(3, 133)
        Me.tb_ChapterName.Name = "tb_ChapterName"
        Me.tb_ChapterName.PreventEnterBeep = True
        Me.tb_ChapterName.Size = New System.Drawing.Size(245, 20)
        Me.tb_ChapterName.TabIndex = 1
        '
        'LabelX5
        '
        '
        '
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX5.Location = New System.Drawing.Point(3, 43)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(245, 24)
        Me.LabelX5.TabIndex = 57
        Me.LabelX5.Text = "Report Structure:"
        '
        'btn_MoveUp
        '
        Me.btn_MoveUp.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_MoveUp.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_MoveUp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_MoveUp.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Arrow_Up_24
        Me.btn_MoveUp.Location = New System.Drawing.Point(740, 43)
        Me.btn_MoveUp.Name = "btn_MoveUp"
        Me.TableLayoutPanel1.SetRowSpan(Me.btn_MoveUp, 2)
        Me.btn_MoveUp.Size = New System.Drawing.Size(36, 54)
        Me.btn_MoveUp.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_MoveUp.TabIndex = 7
        '
        'tre_CarSelection2
        '
        Me.tre_CarSelection2.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tre_CarSelection2.AllowDrop = True
        Me.tre_CarSelection2.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.tre_CarSelection2.BackgroundStyle.Class = "TreeBorderKey"
        Me.tre_CarSelection2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tre_CarSelection2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tre_CarSelection2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tre_CarSelection2.Location = New System.Drawing.Point(497, 73)
        Me.tre_CarSelection2.Name = "tre_CarSelection2"
        Me.tre_CarSelection2.Nodes.AddRange(New DevComponents.AdvTree.Node() {Me.Node1})
        Me.tre_CarSelection2.NodesConnector = Me.NodeConnector2
        Me.tre_CarSelection2.NodeStyle = Me.ElementStyle2
        Me.tre_CarSelection2.PathSeparator = ";"
        Me.TableLayoutPanel1.SetRowSpan(Me.tre_CarSelection2, 5)
        Me.tre_CarSelection2.Size = New System.Drawing.Size(237, 334)
        Me.tre_CarSelection2.Styles.Add(Me.ElementStyle2)
        Me.tre_CarSelection2.TabIndex = 4
        Me.tre_CarSelection2.Text = "AdvTree1"
        '
        'Node1
        '
        Me.Node1.Expanded = True
        Me.Node1.Name = "Node1"
        Me.Node1.Text = "Node1"
        '
        'NodeConnector2
        '
        Me.NodeConnector2.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle2
        '
        Me.ElementStyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle2.Name = "ElementStyle2"
        Me.ElementStyle2.TextColor = System.Drawing.SystemColors.ControlText
        '
        'LabelX1
        '
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX1.Location = New System.Drawing.Point(254, 43)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(237, 24)
        Me.LabelX1.TabIndex = 53
        Me.LabelX1.Text = "Session Selection:"
        '
        'LabelX2
        '
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX2.Location = New System.Drawing.Point(497, 43)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(237, 24)
        Me.LabelX2.TabIndex = 54
        Me.LabelX2.Text = "Car Selection:"
        '
        'LabelX3
        '
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX3.Location = New System.Drawing.Point(497, 413)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(237, 24)
        Me.LabelX3.TabIndex = 55
        Me.LabelX3.Text = "Focus Cars:"
        '
        'LabelX4
        '
        '
        '
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX4.Location = New System.Drawing.Point(3, 103)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(245, 24)
        Me.LabelX4.TabIndex = 56
        Me.LabelX4.Text = "Chapter Name:"
        '
        'tb_FocusCars
        '
        Me.tb_FocusCars.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_FocusCars.Border.Class = "TextBoxBorder"
        Me.tb_FocusCars.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_FocusCars.DisabledBackColor = System.Drawing.Color.White
        Me.tb_FocusCars.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_FocusCars.ForeColor = System.Drawing.Color.Black
        Me.tb_FocusCars.Location = New System.Drawing.Point(497, 443)
        Me.tb_FocusCars.Name = "tb_FocusCars"
        Me.tb_FocusCars.PreventEnterBeep = True
        Me.tb_FocusCars.Size = New System.Drawing.Size(237, 20)
        Me.tb_FocusCars.TabIndex = 5
        '
        'cmb_ReportStructure
        '
        Me.cmb_ReportStructure.DisplayMember = "Text"
        Me.cmb_ReportStructure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmb_ReportStructure.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmb_ReportStructure.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_ReportStructure.ForeColor = System.Drawing.Color.Black
        Me.cmb_ReportStructure.FormattingEnabled = True
        Me.cmb_ReportStructure.ItemHeight = 14
        Me.cmb_ReportStructure.Location = New System.Drawing.Point(3, 73)
        Me.cmb_ReportStructure.Name = "cmb_ReportStructure"
        Me.cmb_ReportStructure.Size = New System.Drawing.Size(245, 20)
        Me.cmb_ReportStructure.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmb_ReportStructure.TabIndex = 0
        '
        'btn_CopyCarSelection
        '
        Me.btn_CopyCarSelection.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_CopyCarSelection.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_CopyCarSelection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_CopyCarSelection.Location = New System.Drawing.Point(497, 473)
        Me.btn_CopyCarSelection.Name = "btn_CopyCarSelection"
        Me.btn_CopyCarSelection.Size = New System.Drawing.Size(237, 24)
        Me.btn_CopyCarSelection.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_CopyCarSelection.TabIndex = 6
        Me.btn_CopyCarSelection.Text = "Copy Car Selection to all Chapters"
        '
        'btn_MoveDown
        '
        Me.btn_MoveDown.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_MoveDown.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_MoveDown.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_MoveDown.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Arrow_Down_24
        Me.btn_MoveDown.Location = New System.Drawing.Point(740, 443)
        Me.btn_MoveDown.Name = "btn_MoveDown"
        Me.TableLayoutPanel1.SetRowSpan(Me.btn_MoveDown, 2)
        Me.btn_MoveDown.Size = New System.Drawing.Size(36, 54)
        Me.btn_MoveDown.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_MoveDown.TabIndex = 9
        '
        'btn_DeleteChapter
        '
        Me.btn_DeleteChapter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_DeleteChapter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_DeleteChapter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_DeleteChapter.Image = Global.BrivoVik.Desktop.My.Resources.Resources.Delete_24
        Me.btn_DeleteChapter.Location = New System.Drawing.Point(740, 103)
        Me.btn_DeleteChapter.Name = "btn_DeleteChapter"
        Me.TableLayoutPanel1.SetRowSpan(Me.btn_DeleteChapter, 5)
        Me.btn_DeleteChapter.Size = New System.Drawing.Size(36, 334)
        Me.btn_DeleteChapter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_DeleteChapter.TabIndex = 8
        '
        'chb_IncludeChapter
        '
        '
        '
        '
        Me.chb_IncludeChapter.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chb_IncludeChapter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chb_IncludeChapter.Location = New System.Drawing.Point(3, 163)
        Me.chb_IncludeChapter.Name = "chb_IncludeChapter"
        Me.chb_IncludeChapter.Size = New System.Drawing.Size(245, 24)
        Me.chb_IncludeChapter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.chb_IncludeChapter.TabIndex = 2
        Me.chb_IncludeChapter.Text = "Include Chapter"
        '
        'lbl_ChapterName
        '
        '
        '
        '
        Me.lbl_ChapterName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.lbl_ChapterName, 4)
        Me.lbl_ChapterName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_ChapterName.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_ChapterName.Location = New System.Drawing.Point(3, 3)
        Me.lbl_ChapterName.Name = "lbl_ChapterName"
        Me.lbl_ChapterName.Size = New System.Drawing.Size(773, 34)
        Me.lbl_ChapterName.TabIndex = 58
        Me.lbl_ChapterName.Text = "LabelX6"
        Me.lbl_ChapterName.TextAlignment = System.Drawing.StringAlignment.Center
        '
        'tre_SessionSelection
        '
        Me.tre_SessionSelection.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tre_SessionSelection.AllowDrop = True
        Me.tre_SessionSelection.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.tre_SessionSelection.BackgroundStyle.Class = "TreeBorderKey"
        Me.tre_SessionSelection.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tre_SessionSelection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tre_SessionSelection.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tre_SessionSelection.Location = New System.Drawing.Point(254, 73)
        Me.tre_SessionSelection.Name = "tre_SessionSelection"
        Me.tre_SessionSelection.Nodes.AddRange(New DevComponents.AdvTree.Node() {Me.Node2})
        Me.tre_SessionSelection.NodesConnector = Me.NodeConnector1
        Me.tre_SessionSelection.NodeStyle = Me.ElementStyle1
        Me.tre_SessionSelection.PathSeparator = ";"
        Me.TableLayoutPanel1.SetRowSpan(Me.tre_SessionSelection, 7)
        Me.tre_SessionSelection.Size = New System.Drawing.Size(237, 394)
        Me.tre_SessionSelection.Styles.Add(Me.ElementStyle1)
        Me.tre_SessionSelection.TabIndex = 3
        Me.tre_SessionSelection.Text = "AdvTree1"
        '
        'Node2
        '
        Me.Node2.Expanded = True
        Me.Node2.Name = "Node2"
        Me.Node2.Text = "Node2"
        '
        'NodeConnector1
        '
        Me.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle1
        '
        Me.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        '
        'ReportChapterConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "ReportChapterConfig"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(785, 506)
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.tre_CarSelection2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tre_SessionSelection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btn_DeleteChapter As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_MoveDown As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_MoveUp As DevComponents.DotNetBar.ButtonX
    Friend WithEvents tre_CarSelection2 As DevComponents.AdvTree.AdvTree
    Friend WithEvents Node1 As DevComponents.AdvTree.Node
    Friend WithEvents NodeConnector2 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle2 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents chb_IncludeChapter As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_ChapterName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents tb_FocusCars As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents cmb_ReportStructure As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents btn_CopyCarSelection As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lbl_ChapterName As DevComponents.DotNetBar.LabelX
    Friend WithEvents tre_SessionSelection As DevComponents.AdvTree.AdvTree
    Friend WithEvents Node2 As DevComponents.AdvTree.Node
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle

End Class
