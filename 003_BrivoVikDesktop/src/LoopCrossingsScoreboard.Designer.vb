<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LoopCrossingsScoreboard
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
        Me.RibbonBar1 = New DevComponents.DotNetBar.RibbonBar()
        Me.ic_Root = New DevComponents.DotNetBar.ItemContainer()
        Me.ic_Reverse = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ReverseOrder = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ic_Offset = New DevComponents.DotNetBar.ItemContainer()
        Me.lbl_Offset = New DevComponents.DotNetBar.LabelItem()
        Me.tb_Offset = New DevComponents.DotNetBar.TextBoxItem()
        Me.SuspendLayout()
        '
        'RibbonBar1
        '
        Me.RibbonBar1.AutoOverflowEnabled = True
        '
        '
        '
        Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.ContainerControlProcessDialogKey = True
        Me.RibbonBar1.DragDropSupport = True
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ic_Root})
        Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Size = New System.Drawing.Size(500, 98)
        Me.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.RibbonBar1.TabIndex = 0
        Me.RibbonBar1.Text = "Options"
        '
        '
        '
        Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ic_Root
        '
        Me.ic_Root.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ic_Root.ItemSpacing = 3
        Me.ic_Root.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ic_Root.Name = "ic_Root"
        Me.ic_Root.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ic_Reverse, Me.ic_Offset})
        Me.ic_Root.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ic_Root.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ic_Reverse
        '
        Me.ic_Reverse.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ic_Reverse.Name = "ic_Reverse"
        Me.ic_Reverse.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ReverseOrder})
        Me.ic_Reverse.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ReverseOrder
        '
        Me.chb_ReverseOrder.GlobalItem = False
        Me.chb_ReverseOrder.Name = "chb_ReverseOrder"
        Me.chb_ReverseOrder.Text = "Reverse order"
        '
        'ic_Offset
        '
        Me.ic_Offset.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ic_Offset.Name = "ic_Offset"
        Me.ic_Offset.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_Offset, Me.tb_Offset})
        Me.ic_Offset.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'lbl_Offset
        '
        Me.lbl_Offset.Name = "lbl_Offset"
        Me.lbl_Offset.Text = "Offset (hrs)"
        Me.lbl_Offset.Width = 80
        '
        'tb_Offset
        '
        Me.tb_Offset.GlobalItem = False
        Me.tb_Offset.Name = "tb_Offset"
        Me.tb_Offset.Text = "0"
        Me.tb_Offset.TextBoxWidth = 50
        Me.tb_Offset.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'LoopCrossingsScoreboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar1)
        Me.Name = "LoopCrossingsScoreboard"
        Me.Size = New System.Drawing.Size(800, 600)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ic_Root As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ic_Reverse As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ReverseOrder As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ic_Offset As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents lbl_Offset As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_Offset As DevComponents.DotNetBar.TextBoxItem

End Class
