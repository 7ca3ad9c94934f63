<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionStatusWorksheet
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
        Me.ConnectionStatus1 = New BrivoVik.Desktop.ConnectionStatus()
        Me.lbl_LastCarOnTrackMessage = New System.Windows.Forms.Label()
        Me.lbl_TodSkew = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ConnectionStatus1
        '
        Me.ConnectionStatus1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ConnectionStatus1.Location = New System.Drawing.Point(0, 0)
        Me.ConnectionStatus1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ConnectionStatus1.Name = "ConnectionStatus1"
        Me.ConnectionStatus1.Size = New System.Drawing.Size(150, 150)
        Me.ConnectionStatus1.TabIndex = 0
        '
        'lbl_LastCarOnTrackMessage
        '
        Me.lbl_LastCarOnTrackMessage.AutoSize = True
        Me.lbl_LastCarOnTrackMessage.BackColor = System.Drawing.Color.Transparent
        Me.lbl_LastCarOnTrackMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_LastCarOnTrackMessage.Location = New System.Drawing.Point(4, 4)
        Me.lbl_LastCarOnTrackMessage.Name = "lbl_LastCarOnTrackMessage"
        Me.lbl_LastCarOnTrackMessage.Size = New System.Drawing.Size(100, 15)
        Me.lbl_LastCarOnTrackMessage.TabIndex = 1
        Me.lbl_LastCarOnTrackMessage.Text = "Last data: N/A"
        '
        'lbl_TodSkew
        '
        Me.lbl_TodSkew.AutoSize = True
        Me.lbl_TodSkew.BackColor = System.Drawing.Color.Transparent
        Me.lbl_TodSkew.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_TodSkew.Location = New System.Drawing.Point(4, 22)
        Me.lbl_TodSkew.Name = "lbl_TodSkew"
        Me.lbl_TodSkew.Size = New System.Drawing.Size(100, 15)
        Me.lbl_TodSkew.TabIndex = 2
        Me.lbl_TodSkew.Text = "TOD skew: N/A"
        '
        'ConnectionStatusWorksheet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lbl_TodSkew)
        Me.Controls.Add(Me.lbl_LastCarOnTrackMessage)
        Me.Controls.Add(Me.ConnectionStatus1)
        Me.DoubleBuffered = True
        Me.Name = "ConnectionStatusWorksheet"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ConnectionStatus1 As ConnectionStatus
    Friend WithEvents lbl_LastCarOnTrackMessage As Windows.Forms.Label
    Friend WithEvents lbl_TodSkew As Windows.Forms.Label
End Class
