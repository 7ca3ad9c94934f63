<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParameterInputControl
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
        tb_FileLocation = New DevComponents.DotNetBar.Controls.TextBoxX()
        TableLayoutPanel1 = New TableLayoutPanel()
        lbl_FileDescription = New Label()
        TableLayoutPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' tb_FileLocation
        ' 
        tb_FileLocation.BackColor = Color.White

        ' 
        ' 
        ' 
        tb_FileLocation.Border.Class = "TextBoxBorder"
        tb_FileLocation.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        tb_FileLocation.DisabledBackColor = Color.White
        tb_FileLocation.Dock = DockStyle.Top
        tb_FileLocation.ForeColor = Color.Black
        tb_FileLocation.Location = New Point(110, 3)
        tb_FileLocation.Name = "tb_FileLocation"
        tb_FileLocation.Size = New Size(94, 20)
        tb_FileLocation.TabIndex = 4
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 3
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 107F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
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
        ' ParameterInputControl
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Transparent
        Controls.Add(TableLayoutPanel1)
        Name = "ParameterInputControl"
        Size = New Size(630, 26)
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel1.PerformLayout()
        ResumeLayout(False)
    End Sub
    Friend WithEvents tb_FileLocation As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lbl_FileDescription As System.Windows.Forms.Label

End Class
