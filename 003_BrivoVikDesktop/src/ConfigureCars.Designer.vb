<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigureCars
    Inherits BaseDisableableControl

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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(ConfigureCars))
        TableLayoutPanel1 = New BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel(components)
        LabelWithAutoSizeText1 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components)
        LabelX1 = New DevComponents.DotNetBar.LabelX()
        PictureBox1 = New PictureBox()
        TableLayoutPanel1.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.ColumnCount = 3
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.Controls.Add(LabelWithAutoSizeText1, 0, 0)
        TableLayoutPanel1.Controls.Add(LabelX1, 0, 2)
        TableLayoutPanel1.Controls.Add(PictureBox1, 1, 1)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 15F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 30F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 55F))
        TableLayoutPanel1.Size = New Size(461, 418)
        TableLayoutPanel1.TabIndex = 4
        ' 
        ' LabelWithAutoSizeText1
        ' 
        LabelWithAutoSizeText1.BackColor = Color.Transparent
        TableLayoutPanel1.SetColumnSpan(LabelWithAutoSizeText1, 3)
        LabelWithAutoSizeText1.Dock = DockStyle.Fill
        LabelWithAutoSizeText1.Font = New Font("Microsoft Sans Serif", 17.89179F)
        LabelWithAutoSizeText1.Location = New Point(3, 0)
        LabelWithAutoSizeText1.Name = "LabelWithAutoSizeText1"
        LabelWithAutoSizeText1.Size = New Size(218, 52)
        LabelWithAutoSizeText1.TabIndex = 1
        LabelWithAutoSizeText1.Text = "Configure Cars"
        LabelWithAutoSizeText1.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' LabelX1
        ' 
        LabelX1.BackColor = Color.Transparent
        LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        TableLayoutPanel1.SetColumnSpan(LabelX1, 3)
        LabelX1.Dock = DockStyle.Fill
        LabelX1.Location = New Point(10, 197)
        LabelX1.Margin = New Padding(10)
        LabelX1.Name = "LabelX1"
        LabelX1.Size = New Size(441, 211)
        LabelX1.TabIndex = 0
        LabelX1.Text = resources.GetString("LabelX1.Text")
        LabelX1.TextLineAlignment = StringAlignment.Near
        LabelX1.WordWrap = True
        ' 
        ' PictureBox1
        ' 
        PictureBox1.BackColor = Color.Transparent
        PictureBox1.Dock = DockStyle.Fill
        PictureBox1.Image = My.Resources.Resources.CarQuickOptions_48
        PictureBox1.Location = New Point(183, 65)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(94, 119)
        PictureBox1.SizeMode = PictureBoxSizeMode.CenterImage
        PictureBox1.TabIndex = 2
        PictureBox1.TabStop = False
        ' 
        ' ConfigureCars
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Transparent
        Controls.Add(TableLayoutPanel1)
        Name = "ConfigureCars"
        Size = New Size(461, 418)
        TableLayoutPanel1.ResumeLayout(False)
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents TableLayoutPanel1 As BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel
    Friend WithEvents LabelWithAutoSizeText1 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox

End Class
