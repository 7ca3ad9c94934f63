<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CreateDisplays
    Inherits BrivoVik.Desktop.BaseDisableableControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        TableLayoutPanel1 = New BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel(components)
        LabelWithAutoSizeText1 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components)
        DoubleBufferedTableLayoutPanel1 = New BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel(components)
        LabelX1 = New DevComponents.DotNetBar.LabelX()
        PictureBox1 = New PictureBox()
        PictureBox2 = New PictureBox()
        PictureBox3 = New PictureBox()
        Panel1 = New Panel()
        btn_CloseWizard = New DevComponents.DotNetBar.ButtonX()
        LabelX2 = New DevComponents.DotNetBar.LabelX()
        TableLayoutPanel1.SuspendLayout()
        DoubleBufferedTableLayoutPanel1.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        CType(PictureBox2, ComponentModel.ISupportInitialize).BeginInit()
        CType(PictureBox3, ComponentModel.ISupportInitialize).BeginInit()
        Panel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.BackColor = Color.Transparent
        TableLayoutPanel1.ColumnCount = 2
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.Controls.Add(LabelWithAutoSizeText1, 0, 0)
        TableLayoutPanel1.Controls.Add(DoubleBufferedTableLayoutPanel1, 0, 1)
        TableLayoutPanel1.Controls.Add(Panel1, 1, 1)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.Location = New Point(0, 0)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 2
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 15F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 85F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.Size = New Size(892, 345)
        TableLayoutPanel1.TabIndex = 5
        ' 
        ' LabelWithAutoSizeText1
        ' 
        LabelWithAutoSizeText1.BackColor = Color.Transparent
        TableLayoutPanel1.SetColumnSpan(LabelWithAutoSizeText1, 2)
        LabelWithAutoSizeText1.Dock = DockStyle.Fill
        LabelWithAutoSizeText1.Font = New Font("Microsoft Sans Serif", 27.39021F)
        LabelWithAutoSizeText1.Location = New Point(3, 0)
        LabelWithAutoSizeText1.Name = "LabelWithAutoSizeText1"
        LabelWithAutoSizeText1.ReferenceText = ""
        LabelWithAutoSizeText1.Size = New Size(886, 51)
        LabelWithAutoSizeText1.TabIndex = 1
        LabelWithAutoSizeText1.Text = "Create Displays"
        LabelWithAutoSizeText1.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' DoubleBufferedTableLayoutPanel1
        ' 
        DoubleBufferedTableLayoutPanel1.BackColor = Color.Transparent
        DoubleBufferedTableLayoutPanel1.ColumnCount = 7
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 10F))
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 10F))
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        DoubleBufferedTableLayoutPanel1.Controls.Add(LabelX1, 0, 1)
        DoubleBufferedTableLayoutPanel1.Controls.Add(PictureBox1, 1, 0)
        DoubleBufferedTableLayoutPanel1.Controls.Add(PictureBox2, 3, 0)
        DoubleBufferedTableLayoutPanel1.Controls.Add(PictureBox3, 5, 0)
        DoubleBufferedTableLayoutPanel1.Dock = DockStyle.Fill
        DoubleBufferedTableLayoutPanel1.Location = New Point(3, 54)
        DoubleBufferedTableLayoutPanel1.Name = "DoubleBufferedTableLayoutPanel1"
        DoubleBufferedTableLayoutPanel1.RowCount = 2
        DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        DoubleBufferedTableLayoutPanel1.Size = New Size(440, 288)
        DoubleBufferedTableLayoutPanel1.TabIndex = 2
        ' 
        ' LabelX1
        ' 
        LabelX1.BackColor = Color.Transparent
        LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        DoubleBufferedTableLayoutPanel1.SetColumnSpan(LabelX1, 7)
        LabelX1.Dock = DockStyle.Fill
        LabelX1.Location = New Point(10, 154)
        LabelX1.Margin = New Padding(10)
        LabelX1.Name = "LabelX1"
        LabelX1.Size = New Size(420, 124)
        LabelX1.TabIndex = 3
        LabelX1.Text = "Displays can be created using the ""Displays"" tab of the ribbon bar."
        LabelX1.TextLineAlignment = StringAlignment.Near
        LabelX1.WordWrap = True
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Dock = DockStyle.Fill
        PictureBox1.Image = My.Resources.Resources.Scoreboard_48x48
        PictureBox1.Location = New Point(63, 3)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(94, 138)
        PictureBox1.SizeMode = PictureBoxSizeMode.CenterImage
        PictureBox1.TabIndex = 0
        PictureBox1.TabStop = False
        ' 
        ' PictureBox2
        ' 
        PictureBox2.Dock = DockStyle.Fill
        PictureBox2.Image = My.Resources.Resources.FullTrackMap2
        PictureBox2.Location = New Point(173, 3)
        PictureBox2.Name = "PictureBox2"
        PictureBox2.Size = New Size(94, 138)
        PictureBox2.SizeMode = PictureBoxSizeMode.CenterImage
        PictureBox2.TabIndex = 1
        PictureBox2.TabStop = False
        ' 
        ' PictureBox3
        ' 
        PictureBox3.Dock = DockStyle.Fill
        PictureBox3.Image = My.Resources.Resources.LAP_CHART
        PictureBox3.Location = New Point(283, 3)
        PictureBox3.Name = "PictureBox3"
        PictureBox3.Size = New Size(94, 138)
        PictureBox3.SizeMode = PictureBoxSizeMode.CenterImage
        PictureBox3.TabIndex = 2
        PictureBox3.TabStop = False
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(btn_CloseWizard)
        Panel1.Controls.Add(LabelX2)
        Panel1.Dock = DockStyle.Fill
        Panel1.Location = New Point(449, 54)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(440, 288)
        Panel1.TabIndex = 3
        ' 
        ' btn_CloseWizard
        ' 
        btn_CloseWizard.AccessibleRole = AccessibleRole.PushButton
        btn_CloseWizard.Anchor = AnchorStyles.Top
        btn_CloseWizard.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
        btn_CloseWizard.Location = New Point(168, 74)
        btn_CloseWizard.Name = "btn_CloseWizard"
        btn_CloseWizard.Size = New Size(104, 43)
        btn_CloseWizard.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        btn_CloseWizard.TabIndex = 5
        btn_CloseWizard.Text = "Close Wizard"
        ' 
        ' LabelX2
        ' 
        LabelX2.BackColor = Color.Transparent
        LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        LabelX2.Dock = DockStyle.Top
        LabelX2.Location = New Point(0, 0)
        LabelX2.Margin = New Padding(10)
        LabelX2.Name = "LabelX2"
        LabelX2.Size = New Size(440, 72)
        LabelX2.TabIndex = 4
        LabelX2.Text = "For more help please visit <a href=""http://vendor.example/help"">vendor.example/help</a>" & vbCrLf & "<br/><br/>" & vbCrLf & "Or check out the <a href=""HELPFILE"">help file</a>."
        LabelX2.TextLineAlignment = StringAlignment.Near
        LabelX2.Visible = False
        LabelX2.WordWrap = True
        ' 
        ' CreateDisplays
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Transparent
        Controls.Add(TableLayoutPanel1)
        Name = "CreateDisplays"
        Size = New Size(892, 345)
        TableLayoutPanel1.ResumeLayout(False)
        DoubleBufferedTableLayoutPanel1.ResumeLayout(False)
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        CType(PictureBox2, ComponentModel.ISupportInitialize).EndInit()
        CType(PictureBox3, ComponentModel.ISupportInitialize).EndInit()
        Panel1.ResumeLayout(False)
        ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel
    Friend WithEvents LabelWithAutoSizeText1 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents DoubleBufferedTableLayoutPanel1 As BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btn_CloseWizard As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
End Class
