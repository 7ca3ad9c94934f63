<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SplashScreen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SplashScreen))
        Me.lbl_Version = New System.Windows.Forms.Label()
        SuspendLayout()
        ' 
        ' lbl_Version
        ' 
        lbl_Version.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        lbl_Version.BackColor = System.Drawing.Color.Transparent
        lbl_Version.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CByte(0))
        lbl_Version.ForeColor = System.Drawing.Color.White
        lbl_Version.Location = New System.Drawing.Point(532, 215)
        lbl_Version.Name = "lbl_Version"
        lbl_Version.Size = New System.Drawing.Size(116, 16)
        lbl_Version.TabIndex = 0
        lbl_Version.Text = "999.999.999.999"
        lbl_Version.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        ' 
        ' SplashScreen
        ' 
        BackColor = System.Drawing.Color.Black
        BackgroundImage = My.Resources.Resources.SplashScreen_Dec29_2016
        ClientSize = New System.Drawing.Size(660, 240)
        Controls.Add(lbl_Version)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Name = "SplashScreen"
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "SplashScreen"
        ResumeLayout(False)
    End Sub
    Friend WithEvents lbl_Version As Windows.Forms.Label
End Class
