Imports DevComponents.DotNetBar.SuperGrid

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CarQuickOptions
    Inherits WinFormsControls.BaseHHForm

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
        SuperGridControl1 = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        TableLayoutPanel1 = New TableLayoutPanel()
        btn_Close = New DevComponents.DotNetBar.ButtonX()
        TableLayoutPanel2 = New TableLayoutPanel()
        GroupBox1 = New GroupBox()
        TableLayoutPanel4 = New TableLayoutPanel()
        opa_Car = New ObjectPlotAppearanceControl()
        TableLayoutPanel3 = New TableLayoutPanel()
        btn_ClearImage = New DevComponents.DotNetBar.ButtonX()
        LabelX6 = New DevComponents.DotNetBar.LabelX()
        pic_CarImage = New PictureBox()
        btn_SelectImage = New DevComponents.DotNetBar.ButtonX()
        GroupBox2 = New GroupBox()
        TableLayoutPanel5 = New TableLayoutPanel()
        opa_Driver = New ObjectPlotAppearanceControl()
        sgc_Drivers = New DevComponents.DotNetBar.SuperGrid.SuperGridControl()
        LayoutGroup1 = New DevComponents.DotNetBar.Layout.LayoutGroup()
        LayoutSpacerItem1 = New DevComponents.DotNetBar.Layout.LayoutSpacerItem()
        flp_DrivingTimeButtons = New FlowLayoutPanel()
        btn_SetCurrentAsInitial = New DevComponents.DotNetBar.ButtonX()
        btn_ResetDrivingTimes = New DevComponents.DotNetBar.ButtonX()
        TableLayoutPanel1.SuspendLayout()
        TableLayoutPanel2.SuspendLayout()
        GroupBox1.SuspendLayout()
        TableLayoutPanel4.SuspendLayout()
        TableLayoutPanel3.SuspendLayout()
        CType(pic_CarImage, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox2.SuspendLayout()
        TableLayoutPanel5.SuspendLayout()
        flp_DrivingTimeButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' SuperGridControl1
        ' 
        SuperGridControl1.BackColor = Color.White
        TableLayoutPanel1.SetColumnSpan(SuperGridControl1, 2)
        SuperGridControl1.Dock = DockStyle.Fill
        SuperGridControl1.FilterExprColors.SysFunction = Color.DarkRed
        SuperGridControl1.ForeColor = Color.Black
        SuperGridControl1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        SuperGridControl1.Location = New Point(3, 3)
        SuperGridControl1.Name = "SuperGridControl1"
        SuperGridControl1.Size = New Size(1053, 258)
        SuperGridControl1.TabIndex = 0
        SuperGridControl1.Text = "SuperGridControl1"
        ' 
        ' TableLayoutPanel1
        ' 
        TableLayoutPanel1.BackColor = Color.Transparent
        TableLayoutPanel1.ColumnCount = 2
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.Controls.Add(SuperGridControl1, 0, 0)
        TableLayoutPanel1.Controls.Add(btn_Close, 1, 2)
        TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 0, 1)
        TableLayoutPanel1.Dock = DockStyle.Fill
        TableLayoutPanel1.ForeColor = Color.Black
        TableLayoutPanel1.Location = New Point(5, 5)
        TableLayoutPanel1.Name = "TableLayoutPanel1"
        TableLayoutPanel1.RowCount = 3
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 30F))
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        TableLayoutPanel1.Size = New Size(1059, 558)
        TableLayoutPanel1.TabIndex = 1
        ' 
        ' btn_Close
        ' 
        btn_Close.AccessibleRole = AccessibleRole.PushButton
        btn_Close.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2010WithBackground
        btn_Close.Dock = DockStyle.Fill
        btn_Close.Location = New Point(982, 531)
        btn_Close.Name = "btn_Close"
        btn_Close.Size = New Size(74, 24)
        btn_Close.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        btn_Close.TabIndex = 1
        btn_Close.Text = "Close"
        ' 
        ' TableLayoutPanel2
        ' 
        TableLayoutPanel2.ColumnCount = 2
        TableLayoutPanel1.SetColumnSpan(TableLayoutPanel2, 2)
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        TableLayoutPanel2.Controls.Add(GroupBox1, 0, 0)
        TableLayoutPanel2.Controls.Add(GroupBox2, 1, 0)
        TableLayoutPanel2.Dock = DockStyle.Fill
        TableLayoutPanel2.ForeColor = Color.Black
        TableLayoutPanel2.Location = New Point(3, 267)
        TableLayoutPanel2.Name = "TableLayoutPanel2"
        TableLayoutPanel2.RowCount = 1
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 228F))
        TableLayoutPanel2.RowStyles.Add(New RowStyle(SizeType.Absolute, 228F))
        TableLayoutPanel2.Size = New Size(1053, 258)
        TableLayoutPanel2.TabIndex = 5
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(TableLayoutPanel4)
        GroupBox1.Dock = DockStyle.Fill
        GroupBox1.ForeColor = Color.Black
        GroupBox1.Location = New Point(3, 3)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(520, 252)
        GroupBox1.TabIndex = 6
        GroupBox1.TabStop = False
        GroupBox1.Text = "Additional Car Options"
        ' 
        ' TableLayoutPanel4
        ' 
        TableLayoutPanel4.ColumnCount = 1
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel4.Controls.Add(opa_Car, 0, 0)
        TableLayoutPanel4.Controls.Add(TableLayoutPanel3, 0, 1)
        TableLayoutPanel4.Dock = DockStyle.Fill
        TableLayoutPanel4.ForeColor = Color.Black
        TableLayoutPanel4.Location = New Point(3, 18)
        TableLayoutPanel4.Name = "TableLayoutPanel4"
        TableLayoutPanel4.RowCount = 2
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Absolute, 95F))
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        TableLayoutPanel4.Size = New Size(514, 231)
        TableLayoutPanel4.TabIndex = 0
        ' 
        ' opa_Car
        ' 
        opa_Car.AutoScroll = True
        opa_Car.ClientObject = Nothing
        opa_Car.Dock = DockStyle.Fill
        opa_Car.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        opa_Car.ForeColor = Color.Black
        opa_Car.Location = New Point(3, 3)
        opa_Car.Name = "opa_Car"
        opa_Car.Size = New Size(508, 89)
        opa_Car.TabIndex = 3
        ' 
        ' TableLayoutPanel3
        ' 
        TableLayoutPanel3.ColumnCount = 3
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel3.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 35F))
        TableLayoutPanel3.Controls.Add(btn_ClearImage, 2, 1)
        TableLayoutPanel3.Controls.Add(LabelX6, 0, 0)
        TableLayoutPanel3.Controls.Add(pic_CarImage, 1, 0)
        TableLayoutPanel3.Controls.Add(btn_SelectImage, 2, 0)
        TableLayoutPanel3.Dock = DockStyle.Fill
        TableLayoutPanel3.ForeColor = Color.Black
        TableLayoutPanel3.Location = New Point(3, 98)
        TableLayoutPanel3.Name = "TableLayoutPanel3"
        TableLayoutPanel3.RowCount = 2
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel3.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel3.Size = New Size(508, 130)
        TableLayoutPanel3.TabIndex = 3
        ' 
        ' btn_ClearImage
        ' 
        btn_ClearImage.AccessibleRole = AccessibleRole.PushButton
        btn_ClearImage.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2010WithBackground
        btn_ClearImage.Dock = DockStyle.Fill
        btn_ClearImage.Image = My.Resources.Resources.Delete_24
        btn_ClearImage.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_ClearImage.Location = New Point(476, 68)
        btn_ClearImage.Name = "btn_ClearImage"
        btn_ClearImage.Size = New Size(29, 59)
        btn_ClearImage.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        btn_ClearImage.TabIndex = 9
        ' 
        ' LabelX6
        ' 
        LabelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        LabelX6.Dock = DockStyle.Fill
        LabelX6.ForeColor = Color.Black
        LabelX6.Location = New Point(3, 3)
        LabelX6.Name = "LabelX6"
        TableLayoutPanel3.SetRowSpan(LabelX6, 2)
        LabelX6.Size = New Size(74, 124)
        LabelX6.TabIndex = 8
        LabelX6.Text = "Car Picture:"
        ' 
        ' pic_CarImage
        ' 
        pic_CarImage.Dock = DockStyle.Fill
        pic_CarImage.ForeColor = Color.Black
        pic_CarImage.Location = New Point(83, 3)
        pic_CarImage.Name = "pic_CarImage"
        TableLayoutPanel3.SetRowSpan(pic_CarImage, 2)
        pic_CarImage.Size = New Size(387, 124)
        pic_CarImage.SizeMode = PictureBoxSizeMode.Zoom
        pic_CarImage.TabIndex = 0
        pic_CarImage.TabStop = False
        ' 
        ' btn_SelectImage
        ' 
        btn_SelectImage.AccessibleRole = AccessibleRole.PushButton
        btn_SelectImage.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2010WithBackground
        btn_SelectImage.Dock = DockStyle.Fill
        btn_SelectImage.Location = New Point(476, 3)
        btn_SelectImage.Name = "btn_SelectImage"
        btn_SelectImage.Size = New Size(29, 59)
        btn_SelectImage.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        btn_SelectImage.TabIndex = 2
        btn_SelectImage.Text = "..."
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Controls.Add(TableLayoutPanel5)
        GroupBox2.Dock = DockStyle.Fill
        GroupBox2.ForeColor = Color.Black
        GroupBox2.Location = New Point(529, 3)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New Size(521, 252)
        GroupBox2.TabIndex = 6
        GroupBox2.TabStop = False
        GroupBox2.Text = "Driver Options"
        ' 
        ' TableLayoutPanel5
        ' 
        TableLayoutPanel5.ColumnCount = 1
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        TableLayoutPanel5.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        TableLayoutPanel5.Controls.Add(opa_Driver, 0, 1)
        TableLayoutPanel5.Controls.Add(sgc_Drivers, 0, 0)
        TableLayoutPanel5.Controls.Add(flp_DrivingTimeButtons, 0, 2)
        TableLayoutPanel5.Dock = DockStyle.Fill
        TableLayoutPanel5.ForeColor = Color.Black
        TableLayoutPanel5.Location = New Point(3, 18)
        TableLayoutPanel5.Name = "TableLayoutPanel5"
        TableLayoutPanel5.RowCount = 3
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel5.RowStyles.Add(New RowStyle(SizeType.Absolute, 40F))
        TableLayoutPanel5.Size = New Size(515, 231)
        TableLayoutPanel5.TabIndex = 4
        ' 
        ' opa_Driver
        ' 
        opa_Driver.AutoScroll = True
        opa_Driver.ClientObject = Nothing
        opa_Driver.Dock = DockStyle.Fill
        opa_Driver.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        opa_Driver.ForeColor = Color.Black
        opa_Driver.Location = New Point(3, 118)
        opa_Driver.Name = "opa_Driver"
        opa_Driver.Size = New Size(509, 110)
        opa_Driver.TabIndex = 4
        ' 
        ' sgc_Drivers
        ' 
        sgc_Drivers.BackColor = Color.White
        sgc_Drivers.Dock = DockStyle.Fill
        sgc_Drivers.FilterExprColors.SysFunction = Color.DarkRed
        sgc_Drivers.ForeColor = Color.Black
        sgc_Drivers.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        sgc_Drivers.Location = New Point(3, 3)
        sgc_Drivers.Name = "sgc_Drivers"
        sgc_Drivers.Size = New Size(509, 109)
        sgc_Drivers.TabIndex = 3
        sgc_Drivers.Text = "SuperGridControl2"
        ' 
        ' LayoutGroup1
        ' 
        LayoutGroup1.Height = 100
        LayoutGroup1.MinSize = New Size(120, 32)
        LayoutGroup1.Name = "LayoutGroup1"
        LayoutGroup1.TextPosition = DevComponents.DotNetBar.Layout.eLayoutPosition.Top
        LayoutGroup1.Width = 200
        ' 
        ' LayoutSpacerItem1
        ' 
        LayoutSpacerItem1.Height = 32
        LayoutSpacerItem1.Name = "LayoutSpacerItem1"
        LayoutSpacerItem1.Width = 32
        ' 
        ' flp_DrivingTimeButtons
        ' 
        flp_DrivingTimeButtons.Dock = DockStyle.Fill
        flp_DrivingTimeButtons.WrapContents = False
        flp_DrivingTimeButtons.Controls.Add(btn_SetCurrentAsInitial)
        flp_DrivingTimeButtons.Controls.Add(btn_ResetDrivingTimes)
        ' 
        ' btn_SetCurrentAsInitial
        ' 
        btn_SetCurrentAsInitial.AccessibleRole = AccessibleRole.PushButton
        btn_SetCurrentAsInitial.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2010WithBackground
        btn_SetCurrentAsInitial.Name = "btn_SetCurrentAsInitial"
        btn_SetCurrentAsInitial.Size = New Size(220, 24)
        btn_SetCurrentAsInitial.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        btn_SetCurrentAsInitial.TabIndex = 10
        btn_SetCurrentAsInitial.Text = "Set Current as Initial Driving Times"
        ' 
        ' btn_ResetDrivingTimes
        ' 
        btn_ResetDrivingTimes.AccessibleRole = AccessibleRole.PushButton
        btn_ResetDrivingTimes.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2010WithBackground
        btn_ResetDrivingTimes.Name = "btn_ResetDrivingTimes"
        btn_ResetDrivingTimes.Size = New Size(160, 24)
        btn_ResetDrivingTimes.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        btn_ResetDrivingTimes.TabIndex = 12
        btn_ResetDrivingTimes.Text = "Reset Driving Times"
        ' 
        ' CarQuickOptions
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1069, 568)
        Controls.Add(TableLayoutPanel1)
        MinimizeBox = False
        Name = "CarQuickOptions"
        Padding = New Padding(5)
        Text = "Car Options"
        TableLayoutPanel1.ResumeLayout(False)
        TableLayoutPanel2.ResumeLayout(False)
        GroupBox1.ResumeLayout(False)
        TableLayoutPanel4.ResumeLayout(False)
        TableLayoutPanel3.ResumeLayout(False)
        CType(pic_CarImage, ComponentModel.ISupportInitialize).EndInit()
        GroupBox2.ResumeLayout(False)
        TableLayoutPanel5.ResumeLayout(False)
        flp_DrivingTimeButtons.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents SuperGridControl1 As SuperGridControl
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents LayoutGroup1 As DevComponents.DotNetBar.Layout.LayoutGroup
    Friend WithEvents LayoutSpacerItem1 As DevComponents.DotNetBar.Layout.LayoutSpacerItem
    Friend WithEvents sgc_Drivers As SuperGridControl
    Friend WithEvents btn_Close As DevComponents.DotNetBar.ButtonX
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents btn_SelectImage As DevComponents.DotNetBar.ButtonX
    Friend WithEvents pic_CarImage As PictureBox
    Friend WithEvents opa_Car As ObjectPlotAppearanceControl
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents LabelX6 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TableLayoutPanel5 As TableLayoutPanel
    Friend WithEvents opa_Driver As ObjectPlotAppearanceControl
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents btn_ClearImage As DevComponents.DotNetBar.ButtonX
    Friend WithEvents flp_DrivingTimeButtons As FlowLayoutPanel
    Friend WithEvents btn_SetCurrentAsInitial As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btn_ResetDrivingTimes As DevComponents.DotNetBar.ButtonX

End Class
