<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class YellowflagScoreboardUI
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
        Me.ItemContainerOffset = New DevComponents.DotNetBar.ItemContainer()
        Me.lbl_Offset = New DevComponents.DotNetBar.LabelItem()
        Me.tb_Offset = New DevComponents.DotNetBar.TextBoxItem()
        Me.SuspendLayout()
        '
        'RibbonBar1
        '
        Me.RibbonBar1.AutoOverflowEnabled = True
        Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.ContainerControlProcessDialogKey = True
        Me.RibbonBar1.DragDropSupport = True
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainerOffset})
        Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Size = New System.Drawing.Size(200, 98)
        Me.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.RibbonBar1.TabIndex = 11
        Me.RibbonBar1.Text = "Settings"
        Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainerOffset
        '
        Me.ItemContainerOffset.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainerOffset.Name = "ItemContainerOffset"
        Me.ItemContainerOffset.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_Offset, Me.tb_Offset})
        Me.ItemContainerOffset.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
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
        'YellowflagScoreboardUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar1)
        Me.Name = "YellowflagScoreboardUI"
        Me.Size = New System.Drawing.Size(663, 410)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainerOffset As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents lbl_Offset As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_Offset As DevComponents.DotNetBar.TextBoxItem

End Class
