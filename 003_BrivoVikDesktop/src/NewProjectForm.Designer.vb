<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NewProjectForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NewProjectForm))
        Me.tb_ProjectName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.tb_ProjectDirectory = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btn_BrowseDirectory = New DevComponents.DotNetBar.ButtonX()
        Me.btn_Ok = New DevComponents.DotNetBar.ButtonX()
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
        Me.AdvTree1 = New DevComponents.AdvTree.AdvTree()
        Me.Node1 = New DevComponents.AdvTree.Node()
        Me.Node2 = New DevComponents.AdvTree.Node()
        Me.Node3 = New DevComponents.AdvTree.Node()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lbl_ProjectTemplateTitle = New DevComponents.DotNetBar.LabelX()
        CType(Me.AdvTree1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tb_ProjectName
        '
        Me.tb_ProjectName.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_ProjectName.Border.Class = "TextBoxBorder"
        Me.tb_ProjectName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_ProjectName, 2)
        Me.tb_ProjectName.DisabledBackColor = System.Drawing.Color.White
        Me.tb_ProjectName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ProjectName.ForeColor = System.Drawing.Color.Black
        Me.tb_ProjectName.Location = New System.Drawing.Point(103, 365)
        Me.tb_ProjectName.Name = "tb_ProjectName"
        Me.tb_ProjectName.Size = New System.Drawing.Size(397, 22)
        Me.tb_ProjectName.TabIndex = 0
        '
        'LabelX1
        '
        Me.LabelX1.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX1.ForeColor = System.Drawing.Color.Black
        Me.LabelX1.Location = New System.Drawing.Point(3, 365)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(94, 22)
        Me.LabelX1.TabIndex = 1
        Me.LabelX1.Text = "Project Name"
        '
        'LabelX2
        '
        Me.LabelX2.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelX2.ForeColor = System.Drawing.Color.Black
        Me.LabelX2.Location = New System.Drawing.Point(3, 393)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(94, 22)
        Me.LabelX2.TabIndex = 2
        Me.LabelX2.Text = "Project Location"
        '
        'tb_ProjectDirectory
        '
        Me.tb_ProjectDirectory.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_ProjectDirectory.Border.Class = "TextBoxBorder"
        Me.tb_ProjectDirectory.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_ProjectDirectory, 2)
        Me.tb_ProjectDirectory.DisabledBackColor = System.Drawing.Color.White
        Me.tb_ProjectDirectory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ProjectDirectory.ForeColor = System.Drawing.Color.Black
        Me.tb_ProjectDirectory.Location = New System.Drawing.Point(103, 393)
        Me.tb_ProjectDirectory.Name = "tb_ProjectDirectory"
        Me.tb_ProjectDirectory.Size = New System.Drawing.Size(397, 22)
        Me.tb_ProjectDirectory.TabIndex = 3
        '
        'btn_BrowseDirectory
        '
        Me.btn_BrowseDirectory.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_BrowseDirectory.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_BrowseDirectory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_BrowseDirectory.Location = New System.Drawing.Point(506, 393)
        Me.btn_BrowseDirectory.Name = "btn_BrowseDirectory"
        Me.btn_BrowseDirectory.Size = New System.Drawing.Size(74, 22)
        Me.btn_BrowseDirectory.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.btn_BrowseDirectory.TabIndex = 4
        Me.btn_BrowseDirectory.Text = "&Browse..."
        '
        'btn_Ok
        '
        Me.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_Ok.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Ok.Location = New System.Drawing.Point(426, 431)
        Me.btn_Ok.Name = "btn_Ok"
        Me.btn_Ok.Size = New System.Drawing.Size(74, 22)
        Me.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.btn_Ok.TabIndex = 5
        Me.btn_Ok.Text = "OK"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Cancel.Location = New System.Drawing.Point(506, 431)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(74, 22)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.btn_Cancel.TabIndex = 6
        Me.btn_Cancel.Text = "Cancel"
        '
        'AdvTree1
        '
        Me.AdvTree1.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.AdvTree1.AllowDrop = True
        Me.AdvTree1.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.AdvTree1.BackgroundStyle.Class = "TreeBorderKey"
        Me.AdvTree1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.AdvTree1, 4)
        Me.AdvTree1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AdvTree1.ForeColor = System.Drawing.Color.Black
        Me.AdvTree1.HotTracking = True
        Me.AdvTree1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.AdvTree1.Location = New System.Drawing.Point(3, 31)
        Me.AdvTree1.Name = "AdvTree1"
        Me.AdvTree1.Nodes.AddRange(New DevComponents.AdvTree.Node() {Me.Node1, Me.Node2, Me.Node3})
        Me.AdvTree1.NodesConnector = Me.NodeConnector1
        Me.AdvTree1.NodeStyle = Me.ElementStyle1
        Me.AdvTree1.PathSeparator = ";"
        Me.AdvTree1.ScrollBarAppearance = DevComponents.DotNetBar.eScrollBarAppearance.ApplicationScroll
        Me.AdvTree1.Size = New System.Drawing.Size(577, 318)
        Me.AdvTree1.Styles.Add(Me.ElementStyle1)
        Me.AdvTree1.TabIndex = 9
        Me.AdvTree1.Text = "AdvTree1"
        Me.AdvTree1.TileSize = New System.Drawing.Size(553, 30)
        Me.AdvTree1.View = DevComponents.AdvTree.eView.Tile
        '
        'Node1
        '
        Me.Node1.Expanded = True
        Me.Node1.Image = My.Resources.Resources.HHProject_48
        Me.Node1.Name = "Node1"
        Me.Node1.Text = "Node1"
        '
        'Node2
        '
        Me.Node2.Expanded = True
        Me.Node2.Image = My.Resources.Resources.HHProject_48
        Me.Node2.Name = "Node2"
        Me.Node2.Text = "Node2"
        '
        'Node3
        '
        Me.Node3.Expanded = True
        Me.Node3.Image = My.Resources.Resources.HHProject_48
        Me.Node3.Name = "Node3"
        Me.Node3.Text = "Node3"
        '
        'NodeConnector1
        '
        Me.NodeConnector1.LineColor = System.Drawing.Color.FromArgb(CType(CType(135, Byte), Integer), CType(CType(135, Byte), Integer), CType(CType(135, Byte), Integer))
        '
        'ElementStyle1
        '
        Me.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.Color.Black
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_ProjectTemplateTitle, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.AdvTree1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_ProjectName, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX1, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelX2, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_BrowseDirectory, 3, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Ok, 2, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 3, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_ProjectDirectory, 1, 4)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.ForeColor = System.Drawing.Color.Black
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 7
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(583, 456)
        Me.TableLayoutPanel1.TabIndex = 10
        '
        'lbl_ProjectTemplateTitle
        '
        Me.lbl_ProjectTemplateTitle.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.lbl_ProjectTemplateTitle.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.lbl_ProjectTemplateTitle, 4)
        Me.lbl_ProjectTemplateTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_ProjectTemplateTitle.ForeColor = System.Drawing.Color.Black
        Me.lbl_ProjectTemplateTitle.Location = New System.Drawing.Point(3, 3)
        Me.lbl_ProjectTemplateTitle.Name = "lbl_ProjectTemplateTitle"
        Me.lbl_ProjectTemplateTitle.Size = New System.Drawing.Size(577, 22)
        Me.lbl_ProjectTemplateTitle.TabIndex = 10
        Me.lbl_ProjectTemplateTitle.Text = "Project Template:"
        Me.lbl_ProjectTemplateTitle.WordWrap = True
        '
        'NewProjectForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(583, 456)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "NewProjectForm"
        Me.Text = "New Project"
        CType(Me.AdvTree1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tb_ProjectName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tb_ProjectDirectory As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btn_BrowseDirectory As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Ok As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents AdvTree1 As DevComponents.AdvTree.AdvTree
    Friend WithEvents Node1 As DevComponents.AdvTree.Node
    Friend WithEvents Node2 As DevComponents.AdvTree.Node
    Friend WithEvents Node3 As DevComponents.AdvTree.Node
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lbl_ProjectTemplateTitle As DevComponents.DotNetBar.LabelX
End Class
