<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadFailedNotifcation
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
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btn_Yes = New DevComponents.DotNetBar.ButtonX()
        Me.btn_No = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelX1.Location = New System.Drawing.Point(0, 0)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(426, 40)
        Me.LabelX1.TabIndex = 3
        Me.LabelX1.Text = "An error was encountered while downloading the software, would you like to try ag" & _
    "ain?"
        Me.LabelX1.WordWrap = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.67!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.67!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Yes, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_No, 2, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 40)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(426, 54)
        Me.TableLayoutPanel1.TabIndex = 4
        '
        'btn_Yes
        '
        Me.btn_Yes.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Yes.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_Yes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Yes.Location = New System.Drawing.Point(74, 3)
        Me.btn_Yes.Name = "btn_Yes"
        Me.btn_Yes.Size = New System.Drawing.Size(135, 48)
        Me.btn_Yes.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_Yes.TabIndex = 0
        Me.btn_Yes.Text = "Yes, try again"
        '
        'btn_No
        '
        Me.btn_No.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_No.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_No.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_No.Location = New System.Drawing.Point(215, 3)
        Me.btn_No.Name = "btn_No"
        Me.btn_No.Size = New System.Drawing.Size(135, 48)
        Me.btn_No.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_No.TabIndex = 2
        Me.btn_No.Text = "No, take me to ZENDARIX!"
        '
        'PromptCloseSoftwareAndInstallNewVersion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.LabelX1)
        Me.Name = "PromptCloseSoftwareAndInstallNewVersion"
        Me.Size = New System.Drawing.Size(426, 178)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btn_Yes As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_No As DevComponents.DotNetBar.ButtonX

End Class
