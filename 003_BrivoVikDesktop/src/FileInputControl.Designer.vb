<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileInputControl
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
        btn_SelectFile = New DevComponents.DotNetBar.ButtonX()
        tb_FileLocation = New DevComponents.DotNetBar.Controls.TextBoxX()
        TableLayoutPanel1 = New TableLayoutPanel()
        lbl_FileDescription = New Label()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' btn_SelectFile
        ' 
        btn_SelectFile.AccessibleRole = AccessibleRole.PushButton
        btn_SelectFile.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        btn_SelectFile.Dock = DockStyle.Top
        btn_SelectFile.Location = New Point(605, 3)
        btn_SelectFile.Name = "btn_SelectFile"
        btn_SelectFile.Size = New Size(22, 20)
        btn_SelectFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn_SelectFile.TabIndex = 5
        btn_SelectFile.Text = "..."
        ' 
        ' tb_FileLocation
        ' 
        tb_FileLocation.BackColor = Color.White

        ' 
        ' 
        ' 
        tb_FileLocation.Border.Class = "TextBoxBorder"
        tb_FileLocation.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' 
        ' 
        tb_FileLocation.ButtonCustom.Tooltip = ""
        ' 
        ' 
        ' 
        tb_FileLocation.ButtonCustom2.Tooltip = ""
        tb_FileLocation.DisabledBackColor = Color.White
        tb_FileLocation.Dock = DockStyle.Top
        tb_FileLocation.ForeColor = Color.Black
        tb_FileLocation.Location = New Point(110, 3)
        tb_FileLocation.Name = "tb_FileLocation"
        tb_FileLocation.Size = New Size(489, 20)
        tb_FileLocation.TabIndex = 4
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 3
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 107F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 28F))
        TableLayoutPanel1.Controls.Add(btn_SelectFile, 2, 0)
        TableLayoutPanel1.Controls.Add(tb_FileLocation, 1, 0)
        TableLayoutPanel1.Controls.Add(lbl_FileDescription, 0, 0)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 1
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.Size = New Size(630, 26)
        TableLayoutPanel1.TabIndex = 6
        ' 
        ' lbl_FileDescription
        ' 
        lbl_FileDescription.AutoSize = True
        lbl_FileDescription.Dock = DockStyle.Top
        lbl_FileDescription.Location = New Point(3, 3)
        lbl_FileDescription.Margin = New Padding(3)
        lbl_FileDescription.Name = "lbl_FileDescription"
        lbl_FileDescription.Size = New Size(101, 13)
        lbl_FileDescription.TabIndex = 0
        lbl_FileDescription.Text = "Sector Analysis"
        lbl_FileDescription.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' FileInputControl
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Transparent
        Controls.Add(TableLayoutPanel1)
        Name = "FileInputControl"
        Size = New Size(630, 26)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents btn_SelectFile As DevComponents.DotNetBar.ButtonX
    Friend WithEvents tb_FileLocation As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lbl_FileDescription As System.Windows.Forms.Label

End Class
