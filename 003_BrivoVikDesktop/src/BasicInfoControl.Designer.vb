<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BasicInfoControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lbl_TimeRemaining = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbl_SessionTime = New System.Windows.Forms.Label()
        Me.lbl_SessionName = New System.Windows.Forms.Label()
        Me.lbl_NumLapsTitle = New System.Windows.Forms.Label()
        Me.lbl_NumLaps = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbl_TimeRemaining
        '
        Me.lbl_TimeRemaining.AutoSize = True
        Me.lbl_TimeRemaining.BackColor = System.Drawing.Color.Transparent
        Me.lbl_TimeRemaining.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_TimeRemaining.Location = New System.Drawing.Point(200, 28)
        Me.lbl_TimeRemaining.Name = "lbl_TimeRemaining"
        Me.lbl_TimeRemaining.Size = New System.Drawing.Size(103, 29)
        Me.lbl_TimeRemaining.TabIndex = 0
        Me.lbl_TimeRemaining.Text = "00:00:00"
        Me.lbl_TimeRemaining.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(191, 29)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Time Remaining"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(309, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(162, 29)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Session Time"
        '
        'lbl_SessionTime
        '
        Me.lbl_SessionTime.AutoSize = True
        Me.lbl_SessionTime.BackColor = System.Drawing.Color.Transparent
        Me.lbl_SessionTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_SessionTime.Location = New System.Drawing.Point(477, 28)
        Me.lbl_SessionTime.Name = "lbl_SessionTime"
        Me.lbl_SessionTime.Size = New System.Drawing.Size(103, 29)
        Me.lbl_SessionTime.TabIndex = 2
        Me.lbl_SessionTime.Text = "00:00:00"
        Me.lbl_SessionTime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbl_SessionName
        '
        Me.lbl_SessionName.AutoSize = True
        Me.lbl_SessionName.BackColor = System.Drawing.Color.Transparent
        Me.lbl_SessionName.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_SessionName.Location = New System.Drawing.Point(3, 0)
        Me.lbl_SessionName.Name = "lbl_SessionName"
        Me.lbl_SessionName.Size = New System.Drawing.Size(171, 29)
        Me.lbl_SessionName.TabIndex = 4
        Me.lbl_SessionName.Text = "Session Name"
        '
        'lbl_NumLapsTitle
        '
        Me.lbl_NumLapsTitle.AutoSize = True
        Me.lbl_NumLapsTitle.BackColor = System.Drawing.Color.Transparent
        Me.lbl_NumLapsTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_NumLapsTitle.Location = New System.Drawing.Point(586, 28)
        Me.lbl_NumLapsTitle.Name = "lbl_NumLapsTitle"
        Me.lbl_NumLapsTitle.Size = New System.Drawing.Size(84, 29)
        Me.lbl_NumLapsTitle.TabIndex = 5
        Me.lbl_NumLapsTitle.Text = "# Laps"
        '
        'lbl_NumLaps
        '
        Me.lbl_NumLaps.AutoSize = True
        Me.lbl_NumLaps.BackColor = System.Drawing.Color.Transparent
        Me.lbl_NumLaps.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_NumLaps.Location = New System.Drawing.Point(676, 28)
        Me.lbl_NumLaps.Name = "lbl_NumLaps"
        Me.lbl_NumLaps.Size = New System.Drawing.Size(78, 29)
        Me.lbl_NumLaps.TabIndex = 6
        Me.lbl_NumLaps.Text = "00000"
        Me.lbl_NumLaps.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BasicInfoControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.Controls.Add(Me.lbl_NumLaps)
        Me.Controls.Add(Me.lbl_NumLapsTitle)
        Me.Controls.Add(Me.lbl_SessionName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbl_SessionTime)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbl_TimeRemaining)
        Me.Name = "BasicInfoControl"
        Me.Size = New System.Drawing.Size(763, 63)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbl_TimeRemaining As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents lbl_SessionTime As Label
    Friend WithEvents lbl_SessionName As Label
    Friend WithEvents lbl_NumLapsTitle As Label
    Friend WithEvents lbl_NumLaps As Label
End Class
