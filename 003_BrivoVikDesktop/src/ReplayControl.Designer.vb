<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReplayControl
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReplayControl))
        Me.sli_ReplaySpeed = New DevComponents.DotNetBar.Controls.Slider()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btn_Seek = New DevComponents.DotNetBar.ButtonX()
        Me.lbl_ReplaySpeed = New System.Windows.Forms.Label()
        Me.btn_PlayPause = New DevComponents.DotNetBar.ButtonX()
        Me.btn_SeekSessionTime = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'sli_ReplaySpeed
        '
        '
        '
        '
        Me.sli_ReplaySpeed.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.sli_ReplaySpeed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sli_ReplaySpeed.LabelVisible = False
        Me.sli_ReplaySpeed.Location = New System.Drawing.Point(192, 3)
        Me.sli_ReplaySpeed.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.sli_ReplaySpeed.Minimum = 1
        Me.sli_ReplaySpeed.Name = "sli_ReplaySpeed"
        Me.sli_ReplaySpeed.Size = New System.Drawing.Size(105, 124)
        Me.sli_ReplaySpeed.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.sli_ReplaySpeed.TabIndex = 0
        Me.sli_ReplaySpeed.Text = "Text"
        Me.sli_ReplaySpeed.Value = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 5
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Seek, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.sli_ReplaySpeed, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_ReplaySpeed, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_PlayPause, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_SeekSessionTime, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(301, 130)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'btn_Seek
        '
        Me.btn_Seek.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Seek.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Seek.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Seek.Image = CType(resources.GetObject("btn_Seek.Image"), System.Drawing.Image)
        Me.btn_Seek.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_Seek.Location = New System.Drawing.Point(95, 1)
        Me.btn_Seek.Margin = New System.Windows.Forms.Padding(1)
        Me.btn_Seek.Name = "btn_Seek"
        Me.btn_Seek.Size = New System.Drawing.Size(45, 128)
        Me.btn_Seek.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.btn_Seek.TabIndex = 3
        '
        'lbl_ReplaySpeed
        '
        Me.lbl_ReplaySpeed.AutoSize = True
        Me.lbl_ReplaySpeed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_ReplaySpeed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lbl_ReplaySpeed.Location = New System.Drawing.Point(145, 0)
        Me.lbl_ReplaySpeed.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbl_ReplaySpeed.Name = "lbl_ReplaySpeed"
        Me.lbl_ReplaySpeed.Size = New System.Drawing.Size(39, 130)
        Me.lbl_ReplaySpeed.TabIndex = 1
        Me.lbl_ReplaySpeed.Text = "100"
        Me.lbl_ReplaySpeed.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btn_PlayPause
        '
        Me.btn_PlayPause.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_PlayPause.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_PlayPause.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_PlayPause.Image = CType(resources.GetObject("btn_PlayPause.Image"), System.Drawing.Image)
        Me.btn_PlayPause.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_PlayPause.Location = New System.Drawing.Point(48, 1)
        Me.btn_PlayPause.Margin = New System.Windows.Forms.Padding(1)
        Me.btn_PlayPause.Name = "btn_PlayPause"
        Me.btn_PlayPause.Size = New System.Drawing.Size(45, 128)
        Me.btn_PlayPause.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.btn_PlayPause.TabIndex = 2
        '
        'btn_SeekSessionTime
        '
        Me.btn_SeekSessionTime.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SeekSessionTime.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btn_SeekSessionTime.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_SeekSessionTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_SeekSessionTime.Image = CType(resources.GetObject("btn_SeekSessionTime.Image"), System.Drawing.Image)
        Me.btn_SeekSessionTime.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_SeekSessionTime.Location = New System.Drawing.Point(1, 1)
        Me.btn_SeekSessionTime.Margin = New System.Windows.Forms.Padding(1)
        Me.btn_SeekSessionTime.Name = "btn_SeekSessionTime"
        Me.btn_SeekSessionTime.Size = New System.Drawing.Size(45, 128)
        Me.btn_SeekSessionTime.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.btn_SeekSessionTime.TabIndex = 3
        '
        'ReplayControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "ReplayControl"
        Me.Size = New System.Drawing.Size(301, 130)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents sli_ReplaySpeed As DevComponents.DotNetBar.Controls.Slider
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lbl_ReplaySpeed As Label
    Friend WithEvents btn_PlayPause As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Seek As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_SeekSessionTime As DevComponents.DotNetBar.ButtonX
End Class
