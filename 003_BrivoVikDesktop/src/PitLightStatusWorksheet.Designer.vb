<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PitLightStatusWorksheet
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
        PitLightStatus1 = New PitLightStatusDisplay()
        RibbonBar2 = New DevComponents.DotNetBar.RibbonBar()
        ItemContainer = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        LabelItemPitLightMode = New DevComponents.DotNetBar.LabelItem()
        cmb_PitLightMode = New DevComponents.DotNetBar.ComboBoxItem()
        SuspendLayout()
        ' 
        ' RibbonBar2
        ' 
        RibbonBar2.AutoOverflowEnabled = True
        RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        RibbonBar2.ContainerControlProcessDialogKey = True
        RibbonBar2.DragDropSupport = True
        RibbonBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {ItemContainer})
        RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        RibbonBar2.Location = New Point(156, 264)
        RibbonBar2.Name = "RibbonBar2"
        RibbonBar2.Size = New Size(544, 98)
        RibbonBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        RibbonBar2.TabIndex = 5
        RibbonBar2.Text = "Pit Lights"
        RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' ItemContainer
        ' 
        ItemContainer.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer.ItemSpacing = 2
        ItemContainer.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        ItemContainer.Name = "ItemContainer1"
        ItemContainer.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {ItemContainer2})
        ItemContainer.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        ' 
        ' ItemContainer2
        ' 
        ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer2.Name = "ItemContainer2"
        ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {LabelItemPitLightMode, cmb_PitLightMode})
        ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' PitLightStatus1
        ' 
        PitLightStatus1.Dock = DockStyle.Fill
        PitLightStatus1.Location = New Point(0, 0)
        PitLightStatus1.Margin = New Padding(4, 3, 4, 3)
        PitLightStatus1.Name = "ConnectionStatus1"
        PitLightStatus1.Size = New Size(150, 150)
        PitLightStatus1.TabIndex = 0
        ' 
        ' LabelItemPitLightMode
        ' 
        LabelItemPitLightMode.Name = "LabelItemPitLightMode"
        LabelItemPitLightMode.Text = "Mode"
        ' 
        ' cmb_PitLightMode
        ' 
        cmb_PitLightMode.ComboWidth = 150
        cmb_PitLightMode.DropDownHeight = 106
        cmb_PitLightMode.GlobalItem = False
        cmb_PitLightMode.Name = "cmb_PitLightMode"
        cmb_PitLightMode.Text = "ComboBoxItem1"
        ' 
        ' PitLightStatusWorksheet
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(PitLightStatus1)
        DoubleBuffered = True
        Name = "PitLightStatusWorksheet"
        ResumeLayout(False)
    End Sub

    Friend WithEvents PitLightStatus1 As PitLightStatusDisplay
    Friend WithEvents RibbonBar2 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItemPitLightMode As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cmb_PitLightMode As DevComponents.DotNetBar.ComboBoxItem

End Class
