<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateSessionStateForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tb_CarNumber = New System.Windows.Forms.TextBox()
        Me.chb_LapNoAndEt = New System.Windows.Forms.CheckBox()
        Me.grp_LapNoAndEt = New System.Windows.Forms.GroupBox()
        Me.tb_ElapsedTime = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tb_LapNumber = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.grp_StintNumber = New System.Windows.Forms.GroupBox()
        Me.tb_StintsCompleted = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chb_StintNumber = New System.Windows.Forms.CheckBox()
        Me.btn_OK = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        Me.tb_StartLapOfCurrentStint = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.grp_LapNoAndEt.SuspendLayout()
        Me.grp_StintNumber.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Car Number:"
        '
        'tb_CarNumber
        '
        Me.tb_CarNumber.Location = New System.Drawing.Point(92, 12)
        Me.tb_CarNumber.Name = "tb_CarNumber"
        Me.tb_CarNumber.Size = New System.Drawing.Size(73, 22)
        Me.tb_CarNumber.TabIndex = 1
        '
        'chb_LapNoAndEt
        '
        Me.chb_LapNoAndEt.AutoSize = True
        Me.chb_LapNoAndEt.Location = New System.Drawing.Point(12, 48)
        Me.chb_LapNoAndEt.Name = "chb_LapNoAndEt"
        Me.chb_LapNoAndEt.Size = New System.Drawing.Size(146, 17)
        Me.chb_LapNoAndEt.TabIndex = 2
        Me.chb_LapNoAndEt.Text = "Lap # and Elapsed Time"
        Me.chb_LapNoAndEt.UseVisualStyleBackColor = True
        '
        'grp_LapNoAndEt
        '
        Me.grp_LapNoAndEt.Controls.Add(Me.tb_ElapsedTime)
        Me.grp_LapNoAndEt.Controls.Add(Me.Label3)
        Me.grp_LapNoAndEt.Controls.Add(Me.tb_LapNumber)
        Me.grp_LapNoAndEt.Controls.Add(Me.Label2)
        Me.grp_LapNoAndEt.Location = New System.Drawing.Point(12, 64)
        Me.grp_LapNoAndEt.Name = "grp_LapNoAndEt"
        Me.grp_LapNoAndEt.Size = New System.Drawing.Size(336, 78)
        Me.grp_LapNoAndEt.TabIndex = 3
        Me.grp_LapNoAndEt.TabStop = False
        '
        'tb_ElapsedTime
        '
        Me.tb_ElapsedTime.Location = New System.Drawing.Point(137, 45)
        Me.tb_ElapsedTime.Name = "tb_ElapsedTime"
        Me.tb_ElapsedTime.Size = New System.Drawing.Size(73, 22)
        Me.tb_ElapsedTime.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(124, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "ET at Last S/F Crossing:"
        '
        'tb_LapNumber
        '
        Me.tb_LapNumber.Location = New System.Drawing.Point(137, 19)
        Me.tb_LapNumber.Name = "tb_LapNumber"
        Me.tb_LapNumber.Size = New System.Drawing.Size(73, 22)
        Me.tb_LapNumber.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(23, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(116, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "# of Laps Completed:"
        '
        'grp_StintNumber
        '
        Me.grp_StintNumber.Controls.Add(Me.tb_StartLapOfCurrentStint)
        Me.grp_StintNumber.Controls.Add(Me.Label5)
        Me.grp_StintNumber.Controls.Add(Me.tb_StintsCompleted)
        Me.grp_StintNumber.Controls.Add(Me.Label4)
        Me.grp_StintNumber.Location = New System.Drawing.Point(12, 165)
        Me.grp_StintNumber.Name = "grp_StintNumber"
        Me.grp_StintNumber.Size = New System.Drawing.Size(336, 87)
        Me.grp_StintNumber.TabIndex = 5
        Me.grp_StintNumber.TabStop = False
        '
        'tb_StintsCompleted
        '
        Me.tb_StintsCompleted.Location = New System.Drawing.Point(137, 19)
        Me.tb_StintsCompleted.Name = "tb_StintsCompleted"
        Me.tb_StintsCompleted.Size = New System.Drawing.Size(73, 22)
        Me.tb_StintsCompleted.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Current Stint Number:"
        '
        'chb_StintNumber
        '
        Me.chb_StintNumber.AutoSize = True
        Me.chb_StintNumber.Location = New System.Drawing.Point(12, 148)
        Me.chb_StintNumber.Name = "chb_StintNumber"
        Me.chb_StintNumber.Size = New System.Drawing.Size(94, 17)
        Me.chb_StintNumber.TabIndex = 4
        Me.chb_StintNumber.Text = "Stint Number"
        Me.chb_StintNumber.UseVisualStyleBackColor = True
        '
        'btn_OK
        '
        Me.btn_OK.Location = New System.Drawing.Point(192, 258)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 23)
        Me.btn_OK.TabIndex = 6
        Me.btn_OK.Text = "OK"
        Me.btn_OK.UseVisualStyleBackColor = True
        '
        'btn_Cancel
        '
        Me.btn_Cancel.Location = New System.Drawing.Point(273, 258)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.btn_Cancel.TabIndex = 7
        Me.btn_Cancel.Text = "Cancel"
        Me.btn_Cancel.UseVisualStyleBackColor = True
        '
        'tb_StartLapOfCurrentStint
        '
        Me.tb_StartLapOfCurrentStint.Location = New System.Drawing.Point(137, 47)
        Me.tb_StartLapOfCurrentStint.Name = "tb_StartLapOfCurrentStint"
        Me.tb_StartLapOfCurrentStint.Size = New System.Drawing.Size(73, 22)
        Me.tb_StartLapOfCurrentStint.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(39, 50)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(92, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Stint Start Lap #:"
        '
        'UpdateSessionStateForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 285)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.grp_StintNumber)
        Me.Controls.Add(Me.chb_StintNumber)
        Me.Controls.Add(Me.grp_LapNoAndEt)
        Me.Controls.Add(Me.chb_LapNoAndEt)
        Me.Controls.Add(Me.tb_CarNumber)
        Me.Controls.Add(Me.Label1)
        Me.Name = "UpdateSessionStateForm"
        Me.Text = "UpdateSessionStateForm"
        Me.grp_LapNoAndEt.ResumeLayout(False)
        Me.grp_LapNoAndEt.PerformLayout()
        Me.grp_StintNumber.ResumeLayout(False)
        Me.grp_StintNumber.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents tb_CarNumber As TextBox
    Friend WithEvents chb_LapNoAndEt As CheckBox
    Friend WithEvents grp_LapNoAndEt As GroupBox
    Friend WithEvents grp_StintNumber As GroupBox
    Friend WithEvents chb_StintNumber As CheckBox
    Friend WithEvents btn_OK As Button
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents tb_ElapsedTime As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents tb_LapNumber As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents tb_StintsCompleted As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tb_StartLapOfCurrentStint As TextBox
    Friend WithEvents Label5 As Label
End Class
