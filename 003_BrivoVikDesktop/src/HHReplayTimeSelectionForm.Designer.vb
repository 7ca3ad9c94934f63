<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HHReplayTimeSelectionForm
  Inherits WinFormsControls.BaseHHForm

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
    Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
    Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
    Me.tb_Hours = New System.Windows.Forms.TextBox()
    Me.tb_Minutes = New System.Windows.Forms.TextBox()
    Me.tb_Seconds = New System.Windows.Forms.TextBox()
    Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
    Me.btn_Ok = New DevComponents.DotNetBar.ButtonX()
    Me.lbl_Hours = New System.Windows.Forms.Label()
    Me.lbl_Minutes = New System.Windows.Forms.Label()
    Me.lbl_Seconds = New System.Windows.Forms.Label()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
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
    'tb_Hours
    '
    Me.tb_Hours.BackColor = System.Drawing.Color.White
    Me.tb_Hours.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tb_Hours.ForeColor = System.Drawing.Color.Black
    Me.tb_Hours.Location = New System.Drawing.Point(73, 3)
    Me.tb_Hours.Name = "tb_Hours"
    Me.tb_Hours.Size = New System.Drawing.Size(65, 22)
    Me.tb_Hours.TabIndex = 2
    '
    'tb_Minutes
    '
    Me.tb_Minutes.BackColor = System.Drawing.Color.White
    Me.tb_Minutes.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tb_Minutes.ForeColor = System.Drawing.Color.Black
    Me.tb_Minutes.Location = New System.Drawing.Point(73, 28)
    Me.tb_Minutes.Name = "tb_Minutes"
    Me.tb_Minutes.Size = New System.Drawing.Size(65, 22)
    Me.tb_Minutes.TabIndex = 2
    '
    'tb_Seconds
    '
    Me.tb_Seconds.BackColor = System.Drawing.Color.White
    Me.tb_Seconds.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tb_Seconds.ForeColor = System.Drawing.Color.Black
    Me.tb_Seconds.Location = New System.Drawing.Point(73, 53)
    Me.tb_Seconds.Name = "tb_Seconds"
    Me.tb_Seconds.Size = New System.Drawing.Size(65, 22)
    Me.tb_Seconds.TabIndex = 2
    '
    'btn_Cancel
    '
    Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
    Me.btn_Cancel.Location = New System.Drawing.Point(73, 95)
    Me.btn_Cancel.Name = "btn_Cancel"
    Me.btn_Cancel.Size = New System.Drawing.Size(65, 23)
    Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
    Me.btn_Cancel.TabIndex = 3
    Me.btn_Cancel.Text = "Cancel"
    '
    'btn_Ok
    '
    Me.btn_Ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btn_Ok.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
    Me.btn_Ok.Location = New System.Drawing.Point(3, 95)
    Me.btn_Ok.Name = "btn_Ok"
    Me.btn_Ok.Size = New System.Drawing.Size(64, 23)
    Me.btn_Ok.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
    Me.btn_Ok.TabIndex = 4
    Me.btn_Ok.Text = "OK"
    '
    'lbl_Hours
    '
    Me.lbl_Hours.AutoSize = True
    Me.lbl_Hours.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lbl_Hours.ForeColor = System.Drawing.Color.Black
    Me.lbl_Hours.Location = New System.Drawing.Point(3, 0)
    Me.lbl_Hours.Name = "lbl_Hours"
    Me.lbl_Hours.Size = New System.Drawing.Size(64, 25)
    Me.lbl_Hours.TabIndex = 1
    Me.lbl_Hours.Text = "Hours:"
    Me.lbl_Hours.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lbl_Minutes
    '
    Me.lbl_Minutes.AutoSize = True
    Me.lbl_Minutes.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lbl_Minutes.ForeColor = System.Drawing.Color.Black
    Me.lbl_Minutes.Location = New System.Drawing.Point(3, 25)
    Me.lbl_Minutes.Name = "lbl_Minutes"
    Me.lbl_Minutes.Size = New System.Drawing.Size(64, 25)
    Me.lbl_Minutes.TabIndex = 1
    Me.lbl_Minutes.Text = "Minutes:"
    Me.lbl_Minutes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lbl_Seconds
    '
    Me.lbl_Seconds.AutoSize = True
    Me.lbl_Seconds.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lbl_Seconds.ForeColor = System.Drawing.Color.Black
    Me.lbl_Seconds.Location = New System.Drawing.Point(3, 50)
    Me.lbl_Seconds.Name = "lbl_Seconds"
    Me.lbl_Seconds.Size = New System.Drawing.Size(64, 25)
    Me.lbl_Seconds.TabIndex = 1
    Me.lbl_Seconds.Text = "Seconds:"
    Me.lbl_Seconds.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
    Me.TableLayoutPanel1.ColumnCount = 2
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.tb_Hours, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.tb_Minutes, 1, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.tb_Seconds, 1, 2)
    Me.TableLayoutPanel1.Controls.Add(Me.lbl_Hours, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.lbl_Minutes, 0, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.lbl_Seconds, 0, 2)
    Me.TableLayoutPanel1.Controls.Add(Me.btn_Ok, 0, 4)
    Me.TableLayoutPanel1.Controls.Add(Me.btn_Cancel, 1, 4)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.ForeColor = System.Drawing.Color.Black
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 8)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 5
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(141, 122)
    Me.TableLayoutPanel1.TabIndex = 5
    '
    'HHReplayTimeSelectionForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(157, 138)
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "HHReplayTimeSelectionForm"
    Me.Padding = New System.Windows.Forms.Padding(8)
    Me.Text = "Select session time"
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.TableLayoutPanel1.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
  Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
  Friend WithEvents tb_Hours As System.Windows.Forms.TextBox
  Friend WithEvents tb_Minutes As System.Windows.Forms.TextBox
  Friend WithEvents tb_Seconds As System.Windows.Forms.TextBox
  Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
  Friend WithEvents btn_Ok As DevComponents.DotNetBar.ButtonX
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents lbl_Hours As System.Windows.Forms.Label
  Friend WithEvents lbl_Minutes As System.Windows.Forms.Label
  Friend WithEvents lbl_Seconds As System.Windows.Forms.Label
End Class
