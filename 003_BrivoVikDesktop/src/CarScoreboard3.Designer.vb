Imports DevComponents
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.SuperGrid
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Scoreboards

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CarScoreboard3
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
        SuperTabControl1 = New SuperTabControl()
        pan_Drivers = New SuperTabControlPanel()
        SuperTabItem4 = New SuperTabItem()
        pan_Stints = New SuperTabControlPanel()
        SuperTabItem5 = New SuperTabItem()
        pan_PitStops = New SuperTabControlPanel()
        SuperTabItem3 = New SuperTabItem()
        pan_BestLaps = New SuperTabControlPanel()
        SuperTabItem2 = New SuperTabItem()
        pan_AllLaps = New SuperTabControlPanel()
        SuperTabItem1 = New SuperTabItem()
        RibbonBar1 = New RibbonBar()
        ItemContainer8 = New ItemContainer()
        ItemContainer9 = New ItemContainer()
        LabelItem2 = New LabelItem()
        ItemContainer1 = New ItemContainer()
        ItemContainer2 = New ItemContainer()
        tb_CarNumber = New TextBoxItem()
        chb_ShowFutureLaps = New CheckBoxItem()
        CType(SuperTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        SuperTabControl1.SuspendLayout()
        SuspendLayout()
        ' 
        ' SuperTabControl1
        ' 
        SuperTabControl1.BackColor = Color.White
        ' 
        ' 
        ' 
        SuperTabControl1.ControlBox.CloseBox.Name = ""
        ' 
        ' 
        ' 
        SuperTabControl1.ControlBox.MenuBox.Name = ""
        SuperTabControl1.ControlBox.Name = ""
        SuperTabControl1.ControlBox.SubItems.AddRange(New DotNetBar.BaseItem() {SuperTabControl1.ControlBox.MenuBox, SuperTabControl1.ControlBox.CloseBox})
        SuperTabControl1.Controls.Add(pan_AllLaps)
        SuperTabControl1.Controls.Add(pan_Drivers)
        SuperTabControl1.Controls.Add(pan_Stints)
        SuperTabControl1.Controls.Add(pan_PitStops)
        SuperTabControl1.Controls.Add(pan_BestLaps)
        SuperTabControl1.Dock = DockStyle.Fill
        SuperTabControl1.ForeColor = Color.Black
        SuperTabControl1.Location = New Point(0, 0)
        SuperTabControl1.Name = "SuperTabControl1"
        SuperTabControl1.ReorderTabsEnabled = True
        SuperTabControl1.SelectedTabFont = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold)
        SuperTabControl1.SelectedTabIndex = 1
        SuperTabControl1.Size = New Size(987, 539)
        SuperTabControl1.TabFont = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        SuperTabControl1.TabIndex = 0
        SuperTabControl1.Tabs.AddRange(New DotNetBar.BaseItem() {SuperTabItem1, SuperTabItem2, SuperTabItem3, SuperTabItem5, SuperTabItem4})
        SuperTabControl1.TabStyle = eSuperTabStyle.Office2010BackstageBlue
        SuperTabControl1.Text = "SuperTabControl1"
        ' 
        ' pan_Drivers
        ' 
        pan_Drivers.Dock = DockStyle.Fill
        pan_Drivers.Location = New Point(0, 23)
        pan_Drivers.Name = "pan_Drivers"
        pan_Drivers.Size = New Size(987, 516)
        pan_Drivers.TabIndex = 0
        pan_Drivers.TabItem = SuperTabItem4
        ' 
        ' SuperTabItem4
        ' 
        SuperTabItem4.AttachedControl = pan_Drivers
        SuperTabItem4.GlobalItem = False
        SuperTabItem4.Name = "SuperTabItem4"
        SuperTabItem4.Text = "Drivers"
        ' 
        ' pan_Stints
        ' 
        pan_Stints.Dock = DockStyle.Fill
        pan_Stints.Location = New Point(0, 23)
        pan_Stints.Name = "pan_Stints"
        pan_Stints.Size = New Size(987, 516)
        pan_Stints.TabIndex = 0
        pan_Stints.TabItem = SuperTabItem5
        ' 
        ' SuperTabItem5
        ' 
        SuperTabItem5.AttachedControl = pan_Stints
        SuperTabItem5.GlobalItem = False
        SuperTabItem5.Name = "SuperTabItem5"
        SuperTabItem5.Text = "Stints"
        ' 
        ' pan_PitStops
        ' 
        pan_PitStops.Dock = DockStyle.Fill
        pan_PitStops.Location = New Point(0, 23)
        pan_PitStops.Name = "pan_PitStops"
        pan_PitStops.Size = New Size(987, 516)
        pan_PitStops.TabIndex = 0
        pan_PitStops.TabItem = SuperTabItem3
        ' 
        ' SuperTabItem3
        ' 
        SuperTabItem3.AttachedControl = pan_PitStops
        SuperTabItem3.GlobalItem = False
        SuperTabItem3.Name = "SuperTabItem3"
        SuperTabItem3.Text = "Pit Stops"
        ' 
        ' pan_BestLaps
        ' 
        pan_BestLaps.Dock = DockStyle.Fill
        pan_BestLaps.Location = New Point(0, 23)
        pan_BestLaps.Name = "pan_BestLaps"
        pan_BestLaps.Size = New Size(987, 516)
        pan_BestLaps.TabIndex = 2
        pan_BestLaps.TabItem = SuperTabItem2
        ' 
        ' SuperTabItem2
        ' 
        SuperTabItem2.AttachedControl = pan_BestLaps
        SuperTabItem2.GlobalItem = False
        SuperTabItem2.Name = "SuperTabItem2"
        SuperTabItem2.Text = "Best Laps"
        ' 
        ' pan_AllLaps
        ' 
        pan_AllLaps.Dock = DockStyle.Fill
        pan_AllLaps.Location = New Point(0, 23)
        pan_AllLaps.Name = "pan_AllLaps"
        pan_AllLaps.Size = New Size(987, 516)
        pan_AllLaps.TabIndex = 1
        pan_AllLaps.TabItem = SuperTabItem1
        ' 
        ' SuperTabItem1
        ' 
        SuperTabItem1.AttachedControl = pan_AllLaps
        SuperTabItem1.GlobalItem = False
        SuperTabItem1.Name = "SuperTabItem1"
        SuperTabItem1.Text = "All Laps"
        ' 
        ' RibbonBar1
        ' 
        RibbonBar1.AutoOverflowEnabled = True
        ' 
        ' 
        ' 
        RibbonBar1.BackgroundMouseOverStyle.CornerType = eCornerType.Square
        ' 
        ' 
        ' 
        RibbonBar1.BackgroundStyle.CornerType = eCornerType.Square
        RibbonBar1.ContainerControlProcessDialogKey = True
        RibbonBar1.DragDropSupport = True
        RibbonBar1.Items.AddRange(New DotNetBar.BaseItem() {ItemContainer8})
        RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        RibbonBar1.Location = New Point(270, 220)
        RibbonBar1.Name = "RibbonBar1"
        RibbonBar1.Size = New Size(446, 98)
        RibbonBar1.Style = eDotNetBarStyle.Office2010
        RibbonBar1.TabIndex = 12
        RibbonBar1.Text = "Settings"
        ' 
        ' 
        ' 
        RibbonBar1.TitleStyle.CornerType = eCornerType.Square
        ' 
        ' 
        ' 
        RibbonBar1.TitleStyleMouseOver.CornerType = eCornerType.Square
        ' 
        ' ItemContainer8
        ' 
        ' 
        ' 
        ' 
        ItemContainer8.BackgroundStyle.CornerType = eCornerType.Square
        ItemContainer8.ItemSpacing = 3
        ItemContainer8.LayoutOrientation = eOrientation.Vertical
        ItemContainer8.MinimumSize = New Size(0, 50)
        ItemContainer8.Name = "ItemContainer8"
        ItemContainer8.SubItems.AddRange(New DotNetBar.BaseItem() {ItemContainer9, ItemContainer1, ItemContainer2})
        ' 
        ' 
        ' 
        ItemContainer8.TitleStyle.CornerType = eCornerType.Square
        ItemContainer8.VerticalItemAlignment = eVerticalItemsAlignment.Middle
        ' 
        ' ItemContainer9
        ' 
        ' 
        ' 
        ' 
        ItemContainer9.BackgroundStyle.CornerType = eCornerType.Square
        ItemContainer9.Name = "ItemContainer9"
        ' 
        ' 
        ' 
        ItemContainer9.TitleStyle.CornerType = eCornerType.Square
        ' 
        ' LabelItem2
        ' 
        LabelItem2.Name = "LabelItem2"
        LabelItem2.Text = "Car #"
        LabelItem2.Width = 40
        ' 
        ' ItemContainer1
        ' 
        ' 
        ' 
        ' 
        ItemContainer1.BackgroundStyle.CornerType = eCornerType.Square
        ItemContainer1.Name = "ItemContainer1"
        ItemContainer1.SubItems.AddRange(New DotNetBar.BaseItem() {LabelItem2, tb_CarNumber})
        ' 
        ' 
        ' 
        ItemContainer1.TitleStyle.CornerType = eCornerType.Square
        ' 
        ' ItemContainer2
        ' 
        ' 
        ' 
        ' 
        ItemContainer2.BackgroundStyle.CornerType = eCornerType.Square
        ItemContainer2.Name = "ItemContainer2"
        ItemContainer2.SubItems.AddRange(New DotNetBar.BaseItem() {chb_ShowFutureLaps})
        ' 
        ' 
        ' 
        ItemContainer2.TitleStyle.CornerType = eCornerType.Square
        ' 
        ' chb_ShowFutureLaps
        ' 
        chb_ShowFutureLaps.GlobalItem = False
        chb_ShowFutureLaps.Name = "chb_ShowFutureLaps"
        chb_ShowFutureLaps.Text = "Show Future Laps"
        ' 
        ' tb_CarNumber
        ' 
        tb_CarNumber.GlobalItem = False
        tb_CarNumber.Name = "tb_CarNumber"
        tb_CarNumber.Text = "TextBoxItem1"
        tb_CarNumber.TextBoxWidth = 50
        tb_CarNumber.WatermarkColor = SystemColors.GrayText
        ' 
        ' CarScoreboard3
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(RibbonBar1)
        Controls.Add(SuperTabControl1)
        Name = "CarScoreboard3"
        Size = New Size(987, 539)
        CType(SuperTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        SuperTabControl1.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents SuperTabControl1 As DotNetBar.SuperTabControl
    Friend WithEvents pan_AllLaps As DotNetBar.SuperTabControlPanel
    Friend WithEvents SuperTabItem1 As DotNetBar.SuperTabItem
    Friend WithEvents pan_BestLaps As DotNetBar.SuperTabControlPanel
    Friend WithEvents SuperTabItem2 As DotNetBar.SuperTabItem
    Friend WithEvents pan_PitStops As DotNetBar.SuperTabControlPanel
    Friend WithEvents SuperTabItem3 As DotNetBar.SuperTabItem
    Friend WithEvents pan_Drivers As DotNetBar.SuperTabControlPanel
    Friend WithEvents SuperTabItem4 As DotNetBar.SuperTabItem
    Friend WithEvents pan_Stints As DotNetBar.SuperTabControlPanel
    Friend WithEvents SuperTabItem5 As DotNetBar.SuperTabItem
    Friend WithEvents chb_ShowFutureLaps As DotNetBar.CheckBoxItem
    Friend WithEvents RibbonBar1 As DotNetBar.RibbonBar
    Friend WithEvents ItemContainer8 As DotNetBar.ItemContainer
    Friend WithEvents ItemContainer9 As DotNetBar.ItemContainer
    Friend WithEvents ItemContainer1 As DotNetBar.ItemContainer
    Friend WithEvents LabelItem2 As DotNetBar.LabelItem
    Friend WithEvents tb_CarNumber As DotNetBar.TextBoxItem
    Friend WithEvents ItemContainer2 As DotNetBar.ItemContainer
End Class
