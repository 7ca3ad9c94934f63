<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrackGapDisplay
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
        Me.components = New System.ComponentModel.Container
        Me.RibbonBar2 = New DevComponents.DotNetBar.RibbonBar
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem
        Me.tb_CarNumber = New DevComponents.DotNetBar.TextBoxItem
        Me.cmb_GapType = New DevComponents.DotNetBar.ComboBoxItem
        Me.chb_HideLapDown = New DevComponents.DotNetBar.CheckBoxItem
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.lbl_CarAhead = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_DeltaAhead = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_ReferenceCar = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_CarBehind = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_DeltaBehind = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'RibbonBar2
        '
        Me.RibbonBar2.AutoOverflowEnabled = True
        '
        '
        '
        Me.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.ContainerControlProcessDialogKey = True
        Me.RibbonBar2.DragDropSupport = True
        Me.RibbonBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1})
        Me.RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar2.Location = New System.Drawing.Point(156, 264)
        Me.RibbonBar2.Name = "RibbonBar2"
        Me.RibbonBar2.Size = New System.Drawing.Size(544, 98)
        Me.RibbonBar2.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.RibbonBar2.TabIndex = 5
        Me.RibbonBar2.Text = "Options"
        '
        '
        '
        Me.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer1
        '
        '
        '
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.ItemSpacing = 6
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer2, Me.ItemContainer3, Me.chb_HideLapDown})
        '
        '
        '
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer2
        '
        '
        '
        '
        Me.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer2.Name = "ItemContainer2"
        Me.ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1, Me.tb_CarNumber})
        '
        '
        '
        Me.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer3
        '
        '
        '
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem2, Me.cmb_GapType})
        '
        '
        '
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem1
        '
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = "Car Number:"
        '
        'LabelItem2
        '
        Me.LabelItem2.Name = "Gap Type:"
        Me.LabelItem2.Text = "Gap Type:"
        Me.LabelItem2.Width = 70
        '
        'tb_CarNumber
        '
        Me.tb_CarNumber.GlobalItem = False
        Me.tb_CarNumber.Name = "tb_CarNumber"
        Me.tb_CarNumber.Text = "TextBoxItem1"
        Me.tb_CarNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_CarNumber.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'cmb_GapType
        '
        Me.cmb_GapType.ComboWidth = 120
        Me.cmb_GapType.DropDownHeight = 110
        Me.cmb_GapType.GlobalItem = False
        Me.cmb_GapType.Name = "cmb_GapType"
        Me.cmb_GapType.Text = "Track"
        '
        'chb_HideLapDown
        '
        Me.chb_HideLapDown.GlobalItem = False
        Me.chb_HideLapDown.Name = "chb_HideLapDown"
        Me.chb_HideLapDown.Text = "Hide Lap Down"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.3!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.3!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.4!))
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1244, 777)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'lbl_CarAhead
        '
        Me.lbl_CarAhead.AutoSize = True
        Me.lbl_CarAhead.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_CarAhead.Font = New System.Drawing.Font("Microsoft Sans Serif", 80.0!)
        Me.lbl_CarAhead.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_CarAhead.Text = "#"
        Me.lbl_CarAhead.ReferenceText = ""
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_CarAhead, 0, 0)
        '
        'lbl_DeltaAhead
        '
        Me.lbl_DeltaAhead.AutoSize = True
        Me.lbl_DeltaAhead.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_DeltaAhead.Font = New System.Drawing.Font("Microsoft Sans Serif", 60.0!)
        Me.lbl_DeltaAhead.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_DeltaAhead.Text = "+0.000"
        Me.lbl_DeltaAhead.ReferenceText = ""
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_DeltaAhead, 1, 0)
        ' 
        'lbl_ReferenceCar
        '
        Me.lbl_ReferenceCar.AutoSize = True
        Me.lbl_ReferenceCar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_ReferenceCar.Font = New System.Drawing.Font("Microsoft Sans Serif", 120.0!)
        Me.lbl_ReferenceCar.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_ReferenceCar.Text = "24"
        Me.lbl_ReferenceCar.ReferenceText = ""
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_ReferenceCar, 0, 1)
        Me.TableLayoutPanel1.SetColumnSpan(Me.lbl_ReferenceCar, 2)
        '
        'lbl_CarBehind
        '
        Me.lbl_CarBehind.AutoSize = True
        Me.lbl_CarBehind.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_CarBehind.Font = New System.Drawing.Font("Microsoft Sans Serif", 80.0!)
        Me.lbl_CarBehind.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_CarBehind.Text = "#"
        Me.lbl_CarBehind.ReferenceText = ""
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_CarBehind, 0, 2)
        '
        'lbl_DeltaBehind
        '
        Me.lbl_DeltaBehind.AutoSize = True
        Me.lbl_DeltaBehind.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_DeltaBehind.Font = New System.Drawing.Font("Microsoft Sans Serif", 60.0!)
        Me.lbl_DeltaBehind.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_DeltaBehind.Text = "-0.000"
        Me.lbl_DeltaBehind.ReferenceText = ""
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_DeltaBehind, 1, 2)
        '
        'TrackGapDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar2)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "TrackGapDisplay"
        Me.Size = New System.Drawing.Size(1244, 777)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RibbonBar2 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_CarNumber As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents cmb_GapType As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents chb_HideLapDown As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lbl_CarAhead As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_DeltaAhead As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_ReferenceCar As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_CarBehind As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_DeltaBehind As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText

End Class
