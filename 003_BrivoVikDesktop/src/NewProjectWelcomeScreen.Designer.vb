<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NewProjectWelcomeScreen
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(NewProjectWelcomeScreen))
        Me.pan_Introduction = New Panel()
        Me.DoubleBufferedTableLayoutPanel1 = New BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel(Me.components)
        Me.btn_Continue = New DevComponents.DotNetBar.ButtonX()
        Me.btn_No = New DevComponents.DotNetBar.ButtonX()
        Me.chb_DoNotShowProjectWizard = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.PictureBox1 = New PictureBox()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.TableLayoutPanel1 = New BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel(Me.components)
        Me.SelectChampionship1 = New SelectChampionship()
        Me.SelectTrack1 = New SelectTrack()
        Me.SelectData1 = New SelectData()
        Me.ConfigureCars1 = New ConfigureCars()
        Me.CreateDisplays1 = New CreateDisplays()
        Me.pan_Introduction.SuspendLayout()
        Me.DoubleBufferedTableLayoutPanel1.SuspendLayout()
        CType(Me.PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' pan_Introduction
        ' 
        Me.pan_Introduction.Controls.Add(Me.DoubleBufferedTableLayoutPanel1)
        Me.pan_Introduction.Dock = DockStyle.Fill
        Me.pan_Introduction.Location = New Point(0, 0)
        Me.pan_Introduction.Name = "pan_Introduction"
        Me.pan_Introduction.Size = New Size(953, 532)
        Me.pan_Introduction.TabIndex = 10
        ' 
        ' DoubleBufferedTableLayoutPanel1
        ' 
        Me.DoubleBufferedTableLayoutPanel1.ColumnCount = 7
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 10F))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100F))
        Me.DoubleBufferedTableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.btn_Continue, 2, 3)
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.btn_No, 4, 3)
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.chb_DoNotShowProjectWizard, 2, 4)
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.PictureBox1, 0, 0)
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.LabelX1, 0, 1)
        Me.DoubleBufferedTableLayoutPanel1.Controls.Add(Me.LabelX2, 1, 2)
        Me.DoubleBufferedTableLayoutPanel1.Location = New Point(56, 51)
        Me.DoubleBufferedTableLayoutPanel1.Name = "DoubleBufferedTableLayoutPanel1"
        Me.DoubleBufferedTableLayoutPanel1.RowCount = 5
        Me.DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 100F))
        Me.DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 50F))
        Me.DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        Me.DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 50F))
        Me.DoubleBufferedTableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        Me.DoubleBufferedTableLayoutPanel1.Size = New Size(863, 415)
        Me.DoubleBufferedTableLayoutPanel1.TabIndex = 4
        ' 
        ' btn_Continue
        ' 
        Me.btn_Continue.AccessibleRole = AccessibleRole.PushButton
        Me.btn_Continue.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_Continue.Dock = DockStyle.Fill
        Me.btn_Continue.Location = New Point(329, 338)
        Me.btn_Continue.Name = "btn_Continue"
        Me.btn_Continue.Size = New Size(94, 44)
        Me.btn_Continue.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_Continue.TabIndex = 1
        Me.btn_Continue.Text = "Get Started!"
        ' 
        ' btn_No
        ' 
        Me.btn_No.AccessibleRole = AccessibleRole.PushButton
        Me.btn_No.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btn_No.Dock = DockStyle.Fill
        Me.btn_No.Location = New Point(439, 338)
        Me.btn_No.Name = "btn_No"
        Me.btn_No.Size = New Size(94, 44)
        Me.btn_No.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btn_No.TabIndex = 2
        Me.btn_No.Text = "No Thanks"
        ' 
        ' chb_DoNotShowProjectWizard
        ' 
        Me.chb_DoNotShowProjectWizard.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.DoubleBufferedTableLayoutPanel1.SetColumnSpan(Me.chb_DoNotShowProjectWizard, 3)
        Me.chb_DoNotShowProjectWizard.Dock = DockStyle.Fill
        Me.chb_DoNotShowProjectWizard.Location = New Point(329, 388)
        Me.chb_DoNotShowProjectWizard.Name = "chb_DoNotShowProjectWizard"
        Me.chb_DoNotShowProjectWizard.Size = New Size(204, 24)
        Me.chb_DoNotShowProjectWizard.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.chb_DoNotShowProjectWizard.TabIndex = 3
        Me.chb_DoNotShowProjectWizard.Text = "Do Not Show in the Future"
        ' 
        ' PictureBox1
        ' 
        Me.DoubleBufferedTableLayoutPanel1.SetColumnSpan(Me.PictureBox1, 7)
        Me.PictureBox1.Dock = DockStyle.Fill
        Me.PictureBox1.Image = My.Resources.BrivoVik_366x110
        Me.PictureBox1.Location = New Point(3, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New Size(857, 94)
        Me.PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        ' 
        ' LabelX1
        ' 
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.DoubleBufferedTableLayoutPanel1.SetColumnSpan(Me.LabelX1, 7)
        Me.LabelX1.Dock = DockStyle.Fill
        Me.LabelX1.Font = New Font("Microsoft Sans Serif", 21.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Me.LabelX1.Location = New Point(3, 103)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New Size(857, 44)
        Me.LabelX1.TabIndex = 5
        Me.LabelX1.Text = "Welcome to your new BrivoVik Project"
        Me.LabelX1.TextAlignment = StringAlignment.Center
        ' 
        ' LabelX2
        ' 
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.DoubleBufferedTableLayoutPanel1.SetColumnSpan(Me.LabelX2, 5)
        Me.LabelX2.Dock = DockStyle.Fill
        Me.LabelX2.Location = New Point(229, 153)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New Size(404, 179)
        Me.LabelX2.TabIndex = 6
        Me.LabelX2.Text = resources.GetString("LabelX2.Text")
        ' 
        ' TableLayoutPanel1
        ' 
        Me.TableLayoutPanel1.BackColor = Color.Transparent
        Me.TableLayoutPanel1.CellBorderStyle = TableLayoutPanelCellBorderStyle.[Single]
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Me.TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Me.TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        Me.TableLayoutPanel1.Controls.Add(Me.SelectChampionship1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.SelectTrack1, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.SelectData1, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ConfigureCars1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.CreateDisplays1, 1, 1)
        Me.TableLayoutPanel1.Location = New Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Padding = New Padding(10)
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        Me.TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        Me.TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        Me.TableLayoutPanel1.Size = New Size(565, 346)
        Me.TableLayoutPanel1.TabIndex = 0
        ' 
        ' SelectChampionship1
        ' 
        Me.SelectChampionship1.BackColor = Color.White
        Me.SelectChampionship1.Disabled = False
        Me.SelectChampionship1.Dock = DockStyle.Fill
        Me.SelectChampionship1.Location = New Point(14, 14)
        Me.SelectChampionship1.Name = "SelectChampionship1"
        Me.SelectChampionship1.Size = New Size(174, 155)
        Me.SelectChampionship1.TabIndex = 6
        ' 
        ' SelectTrack1
        ' 
        Me.SelectTrack1.BackColor = Color.White
        Me.SelectTrack1.Disabled = False
        Me.SelectTrack1.Dock = DockStyle.Fill
        Me.SelectTrack1.Location = New Point(195, 14)
        Me.SelectTrack1.Name = "SelectTrack1"
        Me.SelectTrack1.Size = New Size(174, 155)
        Me.SelectTrack1.TabIndex = 8
        ' 
        ' SelectData1
        ' 
        Me.SelectData1.BackColor = Color.White
        Me.SelectData1.Disabled = False
        Me.SelectData1.Dock = DockStyle.Fill
        Me.SelectData1.Location = New Point(376, 14)
        Me.SelectData1.Name = "SelectData1"
        Me.SelectData1.Size = New Size(175, 155)
        Me.SelectData1.TabIndex = 9
        ' 
        ' ConfigureCars1
        ' 
        Me.ConfigureCars1.BackColor = Color.White
        Me.ConfigureCars1.Disabled = False
        Me.ConfigureCars1.Dock = DockStyle.Fill
        Me.ConfigureCars1.Location = New Point(14, 176)
        Me.ConfigureCars1.Name = "ConfigureCars1"
        Me.ConfigureCars1.Size = New Size(174, 156)
        Me.ConfigureCars1.TabIndex = 10
        ' 
        ' CreateDisplays1
        ' 
        Me.CreateDisplays1.BackColor = Color.White
        Me.TableLayoutPanel1.SetColumnSpan(Me.CreateDisplays1, 2)
        Me.CreateDisplays1.Disabled = False
        Me.CreateDisplays1.Dock = DockStyle.Fill
        Me.CreateDisplays1.Location = New Point(195, 176)
        Me.CreateDisplays1.Name = "CreateDisplays1"
        Me.CreateDisplays1.Size = New Size(356, 156)
        Me.CreateDisplays1.TabIndex = 11
        ' 
        ' NewProjectWelcomeScreen
        ' 
        Me.AutoScaleDimensions = New SizeF(6F, 13F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = Color.White
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.pan_Introduction)
        Me.Name = "NewProjectWelcomeScreen"
        Me.Size = New Size(953, 532)
        Me.pan_Introduction.ResumeLayout(False)
        Me.DoubleBufferedTableLayoutPanel1.ResumeLayout(False)
        CType(Me.PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents TableLayoutPanel1 As BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel
    Friend WithEvents SelectChampionship1 As SelectChampionship
    Friend WithEvents SelectTrack1 As SelectTrack
    Friend WithEvents SelectData1 As SelectData
    Friend WithEvents pan_Introduction As System.Windows.Forms.Panel
    Friend WithEvents btn_No As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_Continue As DevComponents.DotNetBar.ButtonX
    Friend WithEvents chb_DoNotShowProjectWizard As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents ConfigureCars1 As ConfigureCars
    Friend WithEvents CreateDisplays1 As CreateDisplays
    Friend WithEvents DoubleBufferedTableLayoutPanel1 As BeldeVel.Core.WinForms.Controls.DoubleBufferedTableLayoutPanel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
End Class
