<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseForm))
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lbl_LicenseStatus = New System.Windows.Forms.Label()
        Me.btn_ActivateLicense = New DevComponents.DotNetBar.ButtonX()
        Me.btn_RefreshLicense = New DevComponents.DotNetBar.ButtonX()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btn_Close = New DevComponents.DotNetBar.ButtonX()
        Me.tb_InstallationCode = New System.Windows.Forms.TextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(12, 217)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "License key:"
        '
        'lbl_LicenseStatus
        '
        Me.lbl_LicenseStatus.BackColor = System.Drawing.Color.Transparent
        Me.lbl_LicenseStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lbl_LicenseStatus.Location = New System.Drawing.Point(13, 127)
        Me.lbl_LicenseStatus.Name = "lbl_LicenseStatus"
        Me.lbl_LicenseStatus.Size = New System.Drawing.Size(528, 71)
        Me.lbl_LicenseStatus.TabIndex = 4
        Me.lbl_LicenseStatus.Text = "Label4"
        '
        'btn_ActivateLicense
        '
        Me.btn_ActivateLicense.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_ActivateLicense.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_ActivateLicense.Location = New System.Drawing.Point(468, 213)
        Me.btn_ActivateLicense.Name = "btn_ActivateLicense"
        Me.btn_ActivateLicense.Size = New System.Drawing.Size(75, 20)
        Me.btn_ActivateLicense.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_ActivateLicense.TabIndex = 8
        Me.btn_ActivateLicense.Text = "Activate"
        '
        'btn_RefreshLicense
        '
        Me.btn_RefreshLicense.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_RefreshLicense.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_RefreshLicense.Location = New System.Drawing.Point(468, 239)
        Me.btn_RefreshLicense.Name = "btn_RefreshLicense"
        Me.btn_RefreshLicense.Size = New System.Drawing.Size(75, 20)
        Me.btn_RefreshLicense.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_RefreshLicense.TabIndex = 9
        Me.btn_RefreshLicense.Text = "Refresh"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(13, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(528, 102)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 10
        Me.PictureBox1.TabStop = False
        '
        'btn_Close
        '
        Me.btn_Close.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Close.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btn_Close.Location = New System.Drawing.Point(201, 279)
        Me.btn_Close.Name = "btn_Close"
        Me.btn_Close.Size = New System.Drawing.Size(153, 41)
        Me.btn_Close.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_Close.TabIndex = 11
        Me.btn_Close.Text = "Close"
        '
        'tb_InstallationCode
        '
        Me.tb_InstallationCode.Location = New System.Drawing.Point(85, 214)
        Me.tb_InstallationCode.Name = "tb_InstallationCode"
        Me.tb_InstallationCode.Size = New System.Drawing.Size(368, 22)
        Me.tb_InstallationCode.TabIndex = 12
        '
        'LicenseForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(554, 331)
        Me.Controls.Add(Me.tb_InstallationCode)
        Me.Controls.Add(Me.btn_Close)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btn_RefreshLicense)
        Me.Controls.Add(Me.btn_ActivateLicense)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lbl_LicenseStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "License Tools"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lbl_LicenseStatus As System.Windows.Forms.Label
    Friend WithEvents btn_ActivateLicense As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_RefreshLicense As DevComponents.DotNetBar.ButtonX
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btn_Close As DevComponents.DotNetBar.ButtonX
    Friend WithEvents tb_InstallationCode As System.Windows.Forms.TextBox
End Class
