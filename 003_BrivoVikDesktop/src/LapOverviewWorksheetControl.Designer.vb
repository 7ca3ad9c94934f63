<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LapOverviewWorksheetControl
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
        Me.LapOverview1 = New BrivoVik.Desktop.LapOverview
        Me.SuspendLayout()
        '
        'LapOverview1
        '
        Me.LapOverview1.AutoHorizontalScale = True
        Me.LapOverview1.AutoScroll = True
        Me.LapOverview1.BackColor = System.Drawing.Color.Black
        Me.LapOverview1.HorizontalResolution = 30.0R
        Me.LapOverview1.Location = New System.Drawing.Point(0, 0)
        Me.LapOverview1.Name = "LapOverview1"
        Me.LapOverview1.RaceDurationSeconds = 0
        Me.LapOverview1.Size = New System.Drawing.Size(470, 264)
        Me.LapOverview1.TabIndex = 0
        Me.LapOverview1.TimeInSeconds = False
        '
        'LapOverviewWorksheetControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.LapOverview1)
        Me.Name = "LapOverviewWorksheetControl"
        Me.Size = New System.Drawing.Size(470, 264)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LapOverview1 As LapOverview
End Class
