<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TLWsDisplay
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
        Me.RibbonBar1 = New DevComponents.DotNetBar.RibbonBar
        Me.ItemContainer8 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainerRef = New DevComponents.DotNetBar.ItemContainer
        Me.lbl_ReferenceCar = New DevComponents.DotNetBar.LabelItem
        Me.tb_ReferenceCar = New DevComponents.DotNetBar.TextBoxItem
        Me.ItemContainerDelta = New DevComponents.DotNetBar.ItemContainer
        Me.lbl_Delta = New DevComponents.DotNetBar.LabelItem
        Me.tb_Delta = New DevComponents.DotNetBar.TextBoxItem
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainer5 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer
        Me.cmb_RefMode = New DevComponents.DotNetBar.ComboBoxItem
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem
        Me.SuspendLayout()
        '
        'RibbonBar1
        '
        Me.RibbonBar1.AutoOverflowEnabled = True
        Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.ContainerControlProcessDialogKey = True
        Me.RibbonBar1.DragDropSupport = True
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer8, Me.ItemContainer3})
        Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar1.Location = New System.Drawing.Point(121, 213)
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Size = New System.Drawing.Size(446, 98)
        Me.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.RibbonBar1.TabIndex = 11
        Me.RibbonBar1.Text = "Settings"
        Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer8
        '
        Me.ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer8.ItemSpacing = 3
        Me.ItemContainer8.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer8.MinimumSize = New System.Drawing.Size(0, 50)
        Me.ItemContainer8.Name = "ItemContainer8"
        Me.ItemContainer8.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainerRef, Me.ItemContainerDelta, Me.ItemContainer2})
        Me.ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer8.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainerRef
        '
        Me.ItemContainerRef.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainerRef.Name = "ItemContainerRef"
        Me.ItemContainerRef.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_ReferenceCar, Me.tb_ReferenceCar})
        Me.ItemContainerRef.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainerDelta
        '
        Me.ItemContainerDelta.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainerDelta.Name = "ItemContainerDelta"
        Me.ItemContainerDelta.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_Delta, Me.tb_Delta})
        Me.ItemContainerDelta.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'lbl_ReferenceCar
        '
        Me.lbl_ReferenceCar.Name = "lbl_ReferenceCar"
        Me.lbl_ReferenceCar.Text = "Reference Car"
        Me.lbl_ReferenceCar.Width = 80
        '
        'tb_ReferenceCar
        '
        Me.tb_ReferenceCar.GlobalItem = False
        Me.tb_ReferenceCar.Name = "tb_ReferenceCar"
        Me.tb_ReferenceCar.Text = "TextBoxItem1"
        Me.tb_ReferenceCar.TextBoxWidth = 50
        Me.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'lbl_Delta
        '
        Me.lbl_Delta.Name = "lbl_Delta"
        Me.lbl_Delta.Text = "Offset (hrs)"
        Me.lbl_Delta.Width = 80
        '
        'tb_Delta
        '
        Me.tb_Delta.GlobalItem = False
        Me.tb_Delta.Name = "tb_Delta"
        Me.tb_Delta.Text = "TextBoxItem1"
        Me.tb_Delta.TextBoxWidth = 50
        Me.tb_Delta.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'ItemContainer2
        '
        Me.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer2.Name = "ItemContainer2"
        Me.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer3
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer5, Me.ItemContainer6})
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer5
        '
        Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer5.Name = "ItemContainer5"
        Me.ItemContainer5.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1, Me.cmb_RefMode})
        Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer6
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.Name = "ItemContainer6"
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'cmb_RefMode
        '
        Me.cmb_RefMode.ComboWidth = 120
        Me.cmb_RefMode.DropDownHeight = 110
        Me.cmb_RefMode.GlobalItem = False
        Me.cmb_RefMode.Name = "cmb_RefMode"
        Me.cmb_RefMode.Text = "Best"
        '
        'LabelItem1
        '
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = "Flash For:"
        Me.LabelItem1.Width = 70
        '
        'TLWsDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar1)
        Me.Name = "TLWs"
        Me.Size = New System.Drawing.Size(688, 524)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer8 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainerRef As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainerDelta As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents lbl_ReferenceCar As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_ReferenceCar As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents lbl_Delta As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_Delta As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer5 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cmb_RefMode As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer

End Class
