<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetPitInForm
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
        Me.tb_CarID = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.btn_OK = New DevComponents.DotNetBar.ButtonX()
        Me.btn_Cancel = New DevComponents.DotNetBar.ButtonX()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chb_AddSfAndPitOut = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'tb_CarID
        '
        Me.tb_CarID.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.tb_CarID.Border.Class = "TextBoxBorder"
        Me.tb_CarID.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_CarID.DisabledBackColor = System.Drawing.Color.White
        Me.tb_CarID.ForeColor = System.Drawing.Color.Black
        Me.tb_CarID.Location = New System.Drawing.Point(196, 0)
        Me.tb_CarID.Name = "tb_CarID"
        Me.tb_CarID.Size = New System.Drawing.Size(129, 22)
        Me.tb_CarID.TabIndex = 0
        '
        'LabelX1
        '
        Me.LabelX1.AutoSize = True
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(12, 0)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(172, 17)
        Me.LabelX1.TabIndex = 1
        Me.LabelX1.Text = "Cars to pit (leave blank for all cars):"
        '
        'btn_OK
        '
        Me.btn_OK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_OK.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_OK.Location = New System.Drawing.Point(155, 83)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 23)
        Me.btn_OK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_OK.TabIndex = 2
        Me.btn_OK.Text = "OK"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_Cancel.Location = New System.Drawing.Point(250, 83)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Cancel.TabIndex = 3
        Me.btn_Cancel.Text = "Cancel"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(252, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Separate car numbers with comma or semicolon"
        '
        'chb_AddSfAndPitOut
        '
        Me.chb_AddSfAndPitOut.AutoSize = True
        Me.chb_AddSfAndPitOut.Location = New System.Drawing.Point(12, 50)
        Me.chb_AddSfAndPitOut.Name = "chb_AddSfAndPitOut"
        Me.chb_AddSfAndPitOut.Size = New System.Drawing.Size(145, 17)
        Me.chb_AddSfAndPitOut.TabIndex = 5
        Me.chb_AddSfAndPitOut.Text = "Also set back to pit out"
        Me.chb_AddSfAndPitOut.UseVisualStyleBackColor = True
        '
        'SetPitInForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(339, 118)
        Me.Controls.Add(Me.chb_AddSfAndPitOut)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.LabelX1)
        Me.Controls.Add(Me.tb_CarID)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SetPitInForm"
        Me.Text = "Set Cars To Pit In"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents tb_CarID As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents btn_OK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Cancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chb_AddSfAndPitOut As System.Windows.Forms.CheckBox
End Class
