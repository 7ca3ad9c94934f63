<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FilterControl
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
        Me.PanelEx2 = New DevComponents.DotNetBar.PanelEx
        Me.RibbonBar1 = New DevComponents.DotNetBar.RibbonBar
        Me.btn_FilterTree = New DevComponents.DotNetBar.ButtonItem
        Me.ButtonItem1 = New DevComponents.DotNetBar.ButtonItem
        Me.btn_FilterManagement = New DevComponents.DotNetBar.ButtonItem
        Me.btn_ApplyFilterToAllControls = New DevComponents.DotNetBar.ButtonItem
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem
        Me.ComboBoxItem1 = New DevComponents.DotNetBar.ComboBoxItem
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer
        Me.btn_ApplyGlobalFilter = New DevComponents.DotNetBar.ButtonItem
        Me.PanelEx2.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelEx2
        '
        Me.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx2.Controls.Add(Me.RibbonBar1)
        Me.PanelEx2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx2.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx2.Name = "PanelEx2"
        Me.PanelEx2.Size = New System.Drawing.Size(816, 481)
        Me.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx2.Style.GradientAngle = 90
        Me.PanelEx2.TabIndex = 0
        '
        'RibbonBar1
        '
        Me.RibbonBar1.AutoOverflowEnabled = True
        Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.ContainerControlProcessDialogKey = True
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_FilterTree, Me.ButtonItem1, Me.btn_FilterManagement, Me.btn_ApplyFilterToAllControls, Me.ItemContainer1})
        Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar1.Location = New System.Drawing.Point(83, 216)
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Size = New System.Drawing.Size(350, 107)
        Me.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.RibbonBar1.TabIndex = 0
        Me.RibbonBar1.Text = "Filtering"
        Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_FilterTree
        '
        Me.btn_FilterTree.AutoExpandOnClick = True
        Me.btn_FilterTree.Image = Global.BrivoVik.Desktop.My.Resources.Resources.FilterTree_48x48
        Me.btn_FilterTree.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_FilterTree.Name = "btn_FilterTree"
        Me.btn_FilterTree.PopupType = DevComponents.DotNetBar.ePopupType.Container
        Me.btn_FilterTree.SplitButton = True
        Me.btn_FilterTree.SubItemsExpandWidth = 14
        Me.btn_FilterTree.Text = "Filter Tree"
        '
        'ButtonItem1
        '
        Me.ButtonItem1.Image = Global.BrivoVik.Desktop.My.Resources.Resources.AddNewCarFilter_48x48
        Me.ButtonItem1.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem1.Name = "ButtonItem1"
        Me.ButtonItem1.SubItemsExpandWidth = 14
        Me.ButtonItem1.Text = "Add To Project"
        '
        'btn_FilterManagement
        '
        Me.btn_FilterManagement.Image = Global.BrivoVik.Desktop.My.Resources.Resources.CarFilterOptions_48
        Me.btn_FilterManagement.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_FilterManagement.Name = "btn_FilterManagement"
        Me.btn_FilterManagement.SubItemsExpandWidth = 14
        Me.btn_FilterManagement.Text = "Filter Management"
        '
        'btn_ApplyFilterToAllControls
        '
        Me.btn_ApplyFilterToAllControls.Image = Global.BrivoVik.Desktop.My.Resources.Resources.FilterTree_48x48
        Me.btn_ApplyFilterToAllControls.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btn_ApplyFilterToAllControls.Name = "btn_ApplyFilterToAllControls"
        Me.btn_ApplyFilterToAllControls.SubItemsExpandWidth = 14
        Me.btn_ApplyFilterToAllControls.Text = "Apply Filter To All Controls"
        '
        'ItemContainer1
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.ItemContainer1.ItemSpacing = 4
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer3, Me.ComboBoxItem1, Me.ItemContainer2})
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        Me.ItemContainer1.Visible = False
        '
        'ItemContainer3
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1})
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem1
        '
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = "Apply Global to Local"
        '
        'ComboBoxItem1
        '
        Me.ComboBoxItem1.ComboWidth = 120
        Me.ComboBoxItem1.DropDownHeight = 106
        Me.ComboBoxItem1.DropDownWidth = 150
        Me.ComboBoxItem1.Name = "ComboBoxItem1"
        Me.ComboBoxItem1.Text = "ComboBoxItem1"
        Me.ComboBoxItem1.Visible = False
        '
        'ItemContainer2
        '
        Me.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer2.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.ItemContainer2.Name = "ItemContainer2"
        Me.ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_ApplyGlobalFilter})
        Me.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_ApplyGlobalFilter
        '
        Me.btn_ApplyGlobalFilter.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far
        Me.btn_ApplyGlobalFilter.Name = "btn_ApplyGlobalFilter"
        Me.btn_ApplyGlobalFilter.Stretch = True
        Me.btn_ApplyGlobalFilter.Text = "Apply"
        '
        'FilterControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PanelEx2)
        Me.Name = "FilterControl"
        Me.Size = New System.Drawing.Size(816, 481)
        Me.PanelEx2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btn_FilterTree As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem1 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents ComboBoxItem1 As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents btn_ApplyGlobalFilter As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Protected WithEvents PanelEx2 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents btn_FilterManagement As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btn_ApplyFilterToAllControls As DevComponents.DotNetBar.ButtonItem

End Class
