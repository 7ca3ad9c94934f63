<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AskUserToDownloadControl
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
        Me.btn_Remind = New DevComponents.DotNetBar.ButtonX()
        Me.btn_DoNotAsk = New DevComponents.DotNetBar.ButtonX()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelX1.Location = New System.Drawing.Point(0, 0)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(395, 23)
        Me.LabelX1.TabIndex = 0
        Me.LabelX1.Text = "Would you like to update your software now?"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.34!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33!))
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Yes, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_Remind, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btn_DoNotAsk, 2, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 23)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(395, 54)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'btn_Yes
        '
        Me.btn_Yes.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Yes.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_Yes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Yes.Location = New System.Drawing.Point(3, 3)
        Me.btn_Yes.Name = "btn_Yes"
        Me.btn_Yes.Size = New System.Drawing.Size(125, 48)
        Me.btn_Yes.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_Yes.TabIndex = 0
        Me.btn_Yes.Text = "Yes"
        '
        'btn_Remind
        '
        Me.btn_Remind.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_Remind.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_Remind.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_Remind.Location = New System.Drawing.Point(134, 3)
        Me.btn_Remind.Name = "btn_Remind"
        Me.btn_Remind.Size = New System.Drawing.Size(125, 48)
        Me.btn_Remind.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_Remind.TabIndex = 1
        Me.btn_Remind.Text = "Remind me later"
        '
        'btn_DoNotAsk
        '
        Me.btn_DoNotAsk.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_DoNotAsk.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btn_DoNotAsk.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn_DoNotAsk.Location = New System.Drawing.Point(265, 3)
        Me.btn_DoNotAsk.Name = "btn_DoNotAsk"
        Me.btn_DoNotAsk.Size = New System.Drawing.Size(127, 48)
        Me.btn_DoNotAsk.Style = DevComponents.DotNetBar.eDotNetBarStyle.Windows7
        Me.btn_DoNotAsk.TabIndex = 2
        Me.btn_DoNotAsk.Text = "Do not ask again"
        '
        'AskUserToDownloadControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.LabelX1)
        Me.Name = "AskUserToDownloadControl"
        Me.Size = New System.Drawing.Size(395, 136)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btn_Yes As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Remind As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_DoNotAsk As DevComponents.DotNetBar.ButtonX

End Class
