<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AddNewItemToTreeForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

    'Form overrides dispose to clean up the component list.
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
        Me.tre_MainTree = New DevComponents.AdvTree.AdvTree()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.lbl_ItemName = New System.Windows.Forms.Label()
        Me.tb_ItemName = New System.Windows.Forms.TextBox()
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
        Me.btn_Ok = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        CType(Me.tre_MainTree, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tre_MainTree
        '
        Me.tre_MainTree.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tre_MainTree.AllowDrop = True
        Me.tre_MainTree.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tre_MainTree.BackgroundStyle.Class = "TreeBorderKey"
        Me.tre_MainTree.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TableLayoutPanel1.SetColumnSpan(Me.tre_MainTree, 4)
        Me.tre_MainTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tre_MainTree.ForeColor = System.Drawing.Color.Black
        Me.tre_MainTree.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tre_MainTree.Location = New System.Drawing.Point(3, 3)
        Me.tre_MainTree.Name = "tre_MainTree"
        Me.tre_MainTree.NodesConnector = Me.NodeConnector1
        Me.tre_MainTree.NodeStyle = Me.ElementStyle1
        Me.tre_MainTree.PathSeparator = ";"
        Me.tre_MainTree.Size = New System.Drawing.Size(346, 254)
        Me.tre_MainTree.Styles.Add(Me.ElementStyle1)
        Me.tre_MainTree.TabIndex = 0
        Me.tre_MainTree.Text = "AdvTree1"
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
        'lbl_ItemName
        '
        Me.lbl_ItemName.AutoSize = True
        Me.lbl_ItemName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_ItemName.ForeColor = System.Drawing.Color.Black
        Me.lbl_ItemName.Location = New System.Drawing.Point(3, 260)
        Me.lbl_ItemName.Name = "lbl_ItemName"
        Me.lbl_ItemName.Size = New System.Drawing.Size(64, 25)
        Me.lbl_ItemName.TabIndex = 1
        Me.lbl_ItemName.Text = "Item Name"
        Me.lbl_ItemName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_ItemName
        '
        Me.tb_ItemName.BackColor = System.Drawing.Color.White
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_ItemName, 3)
        Me.tb_ItemName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ItemName.ForeColor = System.Drawing.Color.Black
        Me.tb_ItemName.Location = New System.Drawing.Point(73, 263)
        Me.tb_ItemName.Name = "tb_ItemName"
        Me.tb_ItemName.Size = New System.Drawing.Size(276, 22)
        Me.tb_ItemName.TabIndex = 2
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Cancel.Location = New System.Drawing.Point(280, 288)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(69, 23)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Cancel.TabIndex = 3
        Me.btn_Cancel.Text = "Cancel"
        '
        'btn_Ok
        '
        Me.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Ok.Location = New System.Drawing.Point(205, 288)
        Me.btn_Ok.Name = "btn_Ok"
        Me.btn_Ok.Size = New System.Drawing.Size(69, 23)
        Me.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Ok.TabIndex = 4
        Me.btn_Ok.Text = "OK"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 70.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.tb_ItemName, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Ok, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.tre_MainTree, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 3, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_ItemName, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.ForeColor = System.Drawing.Color.Black
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 8)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(352, 315)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'AddNewItemToTreeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(368, 331)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AddNewItemToTreeForm"
        Me.Padding = New System.Windows.Forms.Padding(8)
        Me.Text = "Add New Item"
        CType(Me.tre_MainTree, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tre_MainTree As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents lbl_ItemName As Label
    Friend WithEvents tb_ItemName As TextBox
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Ok As DevComponents.DotNetBar.ButtonX
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
End Class
