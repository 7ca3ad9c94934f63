<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIScoreboard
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
      rbn_1 = New DevComponents.DotNetBar.RibbonBar()
      btn_SaveToProject = New DevComponents.DotNetBar.ButtonItem()
      btn_Save = New DevComponents.DotNetBar.ButtonItem()
      RibbonBarMergeContainer1 = New DevComponents.DotNetBar.RibbonBarMergeContainer()
      RibbonBar1 = New DevComponents.DotNetBar.RibbonBar()
      ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
      ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
      ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
      ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
      LabelItem1 = New DevComponents.DotNetBar.LabelItem()
      tb_ReferenceCar = New DevComponents.DotNetBar.TextBoxItem()
      Me.RibbonBarMergeContainer1.SuspendLayout()
      Me.SuspendLayout()
      '
      'rbn_1
      '
      Me.rbn_1.AutoOverflowEnabled = True
      Me.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.rbn_1.ContainerControlProcessDialogKey = True
      Me.rbn_1.DragDropSupport = True
      Me.rbn_1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_SaveToProject, Me.btn_Save})
      Me.rbn_1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
      Me.rbn_1.Location = New System.Drawing.Point(613, 0)
      Me.rbn_1.Name = "rbn_1"
      Me.rbn_1.Size = New System.Drawing.Size(119, 100)
      Me.rbn_1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
      Me.rbn_1.TabIndex = 5
      Me.rbn_1.Text = "Project"
      Me.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
      '
      'btn_SaveToProject
      '
      Me.btn_SaveToProject.Image = Global.BrivoVik.Desktop.My.Resources.Resources.AddNewScoreboard
      Me.btn_SaveToProject.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
      Me.btn_SaveToProject.Name = "btn_SaveToProject"
      Me.btn_SaveToProject.SubItemsExpandWidth = 14
      Me.btn_SaveToProject.Text = "Save As"
      '
      'btn_Save
      '
      Me.btn_Save.Image = Global.BrivoVik.Desktop.My.Resources.Resources.SaveScoreboard_48x48
      Me.btn_Save.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
      Me.btn_Save.Name = "btn_Save"
      Me.btn_Save.SubItemsExpandWidth = 14
      Me.btn_Save.Text = "Save"
      '
      'RibbonBarMergeContainer1
      '
      Me.RibbonBarMergeContainer1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
      Me.RibbonBarMergeContainer1.Controls.Add(Me.rbn_1)
      Me.RibbonBarMergeContainer1.Location = New System.Drawing.Point(64, 76)
      Me.RibbonBarMergeContainer1.Name = "RibbonBarMergeContainer1"
      Me.RibbonBarMergeContainer1.Size = New System.Drawing.Size(832, 100)
      Me.RibbonBarMergeContainer1.Style.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.RibbonBarMergeContainer1.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.RibbonBarMergeContainer1.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.RibbonBarMergeContainer1.TabIndex = 6
      Me.RibbonBarMergeContainer1.Visible = False
      '
      'RibbonBar1
      '
      Me.RibbonBar1.AutoOverflowEnabled = True
      Me.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.RibbonBar1.ContainerControlProcessDialogKey = True
      Me.RibbonBar1.DragDropSupport = True
      Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1})
      Me.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
      Me.RibbonBar1.Location = New System.Drawing.Point(283, 239)
      Me.RibbonBar1.Name = "RibbonBar1"
      Me.RibbonBar1.Size = New System.Drawing.Size(294, 100)
      Me.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
      Me.RibbonBar1.TabIndex = 7
      Me.RibbonBar1.Text = "Project"
      Me.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
      '
      'ItemContainer1
      '
      Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
      Me.ItemContainer1.Name = "ItemContainer1"
      Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer2, Me.ItemContainer3, Me.ItemContainer4})
      Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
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
      Me.ItemContainer3.Name = "ItemContainer3"
      Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1, Me.tb_ReferenceCar})
      Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      '
      'ItemContainer4
      '
      Me.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      Me.ItemContainer4.Name = "ItemContainer4"
      Me.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
      '
      'LabelItem1
      '
      Me.LabelItem1.Name = "LabelItem1"
      Me.LabelItem1.Text = "Reference Car: "
      '
      'tb_ReferenceCar
      '
      Me.tb_ReferenceCar.GlobalItem = False
      Me.tb_ReferenceCar.Name = "tb_ReferenceCar"
      Me.tb_ReferenceCar.Text = "TextBoxItem1"
      Me.tb_ReferenceCar.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      Me.tb_ReferenceCar.TextBoxWidth = 50
      Me.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText
      '
      'UIScoreboard
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.Controls.Add(Me.RibbonBar1)
      Me.Controls.Add(Me.RibbonBarMergeContainer1)
      Me.Name = "UIScoreboard"
      Me.Size = New System.Drawing.Size(983, 614)
      Me.RibbonBarMergeContainer1.ResumeLayout(False)
      Me.ResumeLayout(False)

  End Sub

  Private WithEvents rbn_1 As DevComponents.DotNetBar.RibbonBar
   Private WithEvents btn_SaveToProject As DevComponents.DotNetBar.ButtonItem
   Private WithEvents btn_Save As DevComponents.DotNetBar.ButtonItem
   Friend WithEvents RibbonBarMergeContainer1 As DevComponents.DotNetBar.RibbonBarMergeContainer
   Private WithEvents RibbonBar1 As DevComponents.DotNetBar.RibbonBar
   Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
   Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
   Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
   Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
   Friend WithEvents tb_ReferenceCar As DevComponents.DotNetBar.TextBoxItem
   Friend WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer

End Class
