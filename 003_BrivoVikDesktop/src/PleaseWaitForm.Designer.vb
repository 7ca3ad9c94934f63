<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PleaseWaitForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm

    Friend WithEvents AntiAliasedLabel1 As BeldeVel.Core.WinForms.Controls.AntiAliasedLabel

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
        Me.components = New System.ComponentModel.Container()
        Me.AntiAliasedLabel1 = New BeldeVel.Core.WinForms.Controls.AntiAliasedLabel(Me.components)
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'AntiAliasedLabel1
        '
        Me.AntiAliasedLabel1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AntiAliasedLabel1.AutoSize = True
        Me.AntiAliasedLabel1.Location = New System.Drawing.Point(23, 45)
        Me.AntiAliasedLabel1.Name = "AntiAliasedLabel1"
        Me.AntiAliasedLabel1.Size = New System.Drawing.Size(186, 13)
        Me.AntiAliasedLabel1.TabIndex = 0
        Me.AntiAliasedLabel1.Text = "Loading remote data. Please wait..."
        Me.AntiAliasedLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProgressBar
        '
        Me.ProgressBar.Maximum = 100
        Me.ProgressBar.Minimum = 0
        Me.ProgressBar.Width = 190
        Me.ProgressBar.Location = New System.Drawing.Point(23, 70)
        Me.ProgressBar.Visible = False
        '
        'PleaseWaitForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(234, 111)
        Me.Controls.Add(Me.AntiAliasedLabel1)
        Me.Controls.Add(Me.ProgressBar)
        Me.Name = "PleaseWaitForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Loading"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
End Class
