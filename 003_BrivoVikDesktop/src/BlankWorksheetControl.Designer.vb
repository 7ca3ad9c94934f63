<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BlankWorksheetControl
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
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.tb_SessionTime = New System.Windows.Forms.TextBox()
        Me.btn_SetSessionTime = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(800, 600)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'tb_SessionTime
        '
        Me.tb_SessionTime.Location = New System.Drawing.Point(142, 645)
        Me.tb_SessionTime.Name = "tb_SessionTime"
        Me.tb_SessionTime.Size = New System.Drawing.Size(75, 20)
        Me.tb_SessionTime.TabIndex = 1
        '
        'btn_SetSessionTime
        '
        Me.btn_SetSessionTime.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_SetSessionTime.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_SetSessionTime.Location = New System.Drawing.Point(223, 645)
        Me.btn_SetSessionTime.Name = "btn_SetSessionTime"
        Me.btn_SetSessionTime.Size = New System.Drawing.Size(75, 20)
        Me.btn_SetSessionTime.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_SetSessionTime.TabIndex = 2
        Me.btn_SetSessionTime.Text = "SET"
        '
        'LabelX1
        '
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(27, 647)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(109, 15)
        Me.LabelX1.TabIndex = 3
        Me.LabelX1.Text = "Current Session Time"
        '
        'BlankWorksheetControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.LabelX1)
        Me.Controls.Add(Me.btn_SetSessionTime)
        Me.Controls.Add(Me.tb_SessionTime)
        Me.Controls.Add(Me.PictureBox1)
        Me.WorksheetName = "BlankWorksheetControl"
        Me.Size = New System.Drawing.Size(1065, 719)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents tb_SessionTime As System.Windows.Forms.TextBox
    Friend WithEvents btn_SetSessionTime As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
End Class
