<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ForceSessionStatus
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
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.btn_CheckeredFlag = New DevComponents.DotNetBar.ButtonX()
    Me.btn_GreenFlag = New DevComponents.DotNetBar.ButtonX()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.btn_YellowFlag = New DevComponents.DotNetBar.ButtonX()
    Me.btn_FullCourseYellowFlag = New DevComponents.DotNetBar.ButtonX()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 4
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.btn_FullCourseYellowFlag, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.btn_YellowFlag, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.btn_CheckeredFlag, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.btn_GreenFlag, 0, 0)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 1
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(150, 150)
    Me.TableLayoutPanel1.TabIndex = 0
    '
    'btn_CheckeredFlag
    '
    Me.btn_CheckeredFlag.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btn_CheckeredFlag.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
    Me.btn_CheckeredFlag.Dock = System.Windows.Forms.DockStyle.Fill
    Me.btn_CheckeredFlag.Image = My.Resources.Resources.CheckeredFlag_16
    Me.btn_CheckeredFlag.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
    Me.btn_CheckeredFlag.Location = New System.Drawing.Point(112, 1)
    Me.btn_CheckeredFlag.Margin = New System.Windows.Forms.Padding(1)
    Me.btn_CheckeredFlag.Name = "btn_CheckeredFlag"
    Me.btn_CheckeredFlag.Size = New System.Drawing.Size(37, 148)
    Me.btn_CheckeredFlag.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
    Me.btn_CheckeredFlag.TabIndex = 1
    Me.ToolTip1.SetToolTip(Me.btn_CheckeredFlag, "Set the current session status to yellow")
    '
    'btn_GreenFlag
    '
    Me.btn_GreenFlag.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btn_GreenFlag.BackColor = System.Drawing.Color.Transparent
    Me.btn_GreenFlag.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
    Me.btn_GreenFlag.Dock = System.Windows.Forms.DockStyle.Fill
    Me.btn_GreenFlag.Image = My.Resources.Resources.GreenFlag_16
    Me.btn_GreenFlag.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
    Me.btn_GreenFlag.Location = New System.Drawing.Point(1, 1)
    Me.btn_GreenFlag.Margin = New System.Windows.Forms.Padding(1)
    Me.btn_GreenFlag.Name = "btn_GreenFlag"
    Me.btn_GreenFlag.Size = New System.Drawing.Size(35, 148)
    Me.btn_GreenFlag.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
    Me.btn_GreenFlag.TabIndex = 0
    Me.ToolTip1.SetToolTip(Me.btn_GreenFlag, "Set the current session status to green")
    '
    'ToolTip1
    '
    Me.ToolTip1.Active = False
    '
    'btn_YellowFlag
    '
    Me.btn_YellowFlag.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btn_YellowFlag.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
    Me.btn_YellowFlag.Dock = System.Windows.Forms.DockStyle.Fill
    Me.btn_YellowFlag.Image = My.Resources.Resources.YellowFlag_16
    Me.btn_YellowFlag.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
    Me.btn_YellowFlag.Location = New System.Drawing.Point(38, 1)
    Me.btn_YellowFlag.Margin = New System.Windows.Forms.Padding(1)
    Me.btn_YellowFlag.Name = "btn_YellowFlag"
    Me.btn_YellowFlag.Size = New System.Drawing.Size(35, 148)
    Me.btn_YellowFlag.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
    Me.btn_YellowFlag.TabIndex = 2
    Me.ToolTip1.SetToolTip(Me.btn_YellowFlag, "Set the current session status to yellow")
    '
    'btn_FullCourseYellowFlag
    '
    Me.btn_FullCourseYellowFlag.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btn_FullCourseYellowFlag.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
    Me.btn_FullCourseYellowFlag.Dock = System.Windows.Forms.DockStyle.Fill
    Me.btn_FullCourseYellowFlag.Image = My.Resources.Resources.FullCourseYellowFlag_16
    Me.btn_FullCourseYellowFlag.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
    Me.btn_FullCourseYellowFlag.Location = New System.Drawing.Point(75, 1)
    Me.btn_FullCourseYellowFlag.Margin = New System.Windows.Forms.Padding(1)
    Me.btn_FullCourseYellowFlag.Name = "btn_FullCourseYellowFlag"
    Me.btn_FullCourseYellowFlag.Size = New System.Drawing.Size(35, 148)
    Me.btn_FullCourseYellowFlag.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
    Me.btn_FullCourseYellowFlag.TabIndex = 3
    Me.ToolTip1.SetToolTip(Me.btn_FullCourseYellowFlag, "Set the current session status to yellow")
    '
    'ForceSessionStatus
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.Name = "ForceSessionStatus"
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
  Friend WithEvents btn_CheckeredFlag As DevComponents.DotNetBar.ButtonX
  Friend WithEvents btn_GreenFlag As DevComponents.DotNetBar.ButtonX
  Friend WithEvents ToolTip1 As ToolTip
  Friend WithEvents btn_FullCourseYellowFlag As DevComponents.DotNetBar.ButtonX
  Friend WithEvents btn_YellowFlag As DevComponents.DotNetBar.ButtonX
End Class
