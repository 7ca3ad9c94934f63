<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CarStopwatch
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RibbonBar2 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem()
        Me.tb_CarNumber = New DevComponents.DotNetBar.TextBoxItem()
        Me.chb_PitCountdown = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.tb_TimeToPitStall = New DevComponents.DotNetBar.TextBoxItem()
        Me.LayoutGroup1 = New DevComponents.DotNetBar.Layout.LayoutGroup()
        Me.LayoutSpacerItem1 = New DevComponents.DotNetBar.Layout.LayoutSpacerItem()
        Me.lbl_Status = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_SectorLocation = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnl_CarNumberAndTime = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.lbl_LapTime = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.lbl_CarNumber = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnl_CarNumberAndTime.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'RibbonBar2
        '
        Me.RibbonBar2.AutoOverflowEnabled = True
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
        Me.RibbonBar2.Text = "Stopwatch Options"
        Me.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer1
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.ItemSpacing = 6
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer2, Me.chb_PitCountdown, Me.ItemContainer6})
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer2
        '
        Me.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer2.Name = "ItemContainer2"
        Me.ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1, Me.tb_CarNumber})
        Me.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem1
        '
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = "Car Number:"
        '
        'tb_CarNumber
        '
        Me.tb_CarNumber.GlobalItem = False
        Me.tb_CarNumber.Name = "tb_CarNumber"
        Me.tb_CarNumber.Text = "TextBoxItem1"
        Me.tb_CarNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_CarNumber.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'chb_PitCountdown
        '
        Me.chb_PitCountdown.GlobalItem = False
        Me.chb_PitCountdown.Name = "chb_PitCountdown"
        Me.chb_PitCountdown.Text = "Count down to pit stall"
        '
        'ItemContainer6
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.Name = "ItemContainer6"
        Me.ItemContainer6.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem2, Me.tb_TimeToPitStall})
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem2
        '
        Me.LabelItem2.Name = "LabelItem2"
        Me.LabelItem2.Text = "Time to pit stall:"
        '
        'tb_TimeToPitStall
        '
        Me.tb_TimeToPitStall.GlobalItem = False
        Me.tb_TimeToPitStall.Name = "tb_TimeToPitStall"
        Me.tb_TimeToPitStall.Text = "TextBoxItem1"
        Me.tb_TimeToPitStall.TextBoxWidth = 80
        Me.tb_TimeToPitStall.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'LayoutGroup1
        '
        Me.LayoutGroup1.Height = 100
        Me.LayoutGroup1.MinSize = New System.Drawing.Size(120, 32)
        Me.LayoutGroup1.Name = "LayoutGroup1"
        Me.LayoutGroup1.TextPosition = DevComponents.DotNetBar.Layout.eLayoutPosition.Left
        Me.LayoutGroup1.Width = 200
        '
        'LayoutSpacerItem1
        '
        Me.LayoutSpacerItem1.Height = 32
        Me.LayoutSpacerItem1.Name = "LayoutSpacerItem1"
        Me.LayoutSpacerItem1.Width = 32
        '
        'lbl_Status
        '
        Me.lbl_Status.AutoSize = True
        Me.lbl_Status.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_Status.Font = New System.Drawing.Font("Microsoft Sans Serif", 59.36025!)
        Me.lbl_Status.Location = New System.Drawing.Point(0, 0)
        Me.lbl_Status.Margin = New System.Windows.Forms.Padding(0)
        Me.lbl_Status.Name = "lbl_Status"
        Me.lbl_Status.ReferenceText = ""
        Me.lbl_Status.Size = New System.Drawing.Size(311, 388)
        Me.lbl_Status.TabIndex = 0
        Me.lbl_Status.Text = "RUN"
        Me.lbl_Status.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_SectorLocation
        '
        Me.lbl_SectorLocation.AutoSize = True
        Me.lbl_SectorLocation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_SectorLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 81.8336!)
        Me.lbl_SectorLocation.Location = New System.Drawing.Point(0, 388)
        Me.lbl_SectorLocation.Margin = New System.Windows.Forms.Padding(0)
        Me.lbl_SectorLocation.Name = "lbl_SectorLocation"
        Me.lbl_SectorLocation.ReferenceText = ""
        Me.lbl_SectorLocation.Size = New System.Drawing.Size(311, 389)
        Me.lbl_SectorLocation.TabIndex = 0
        Me.lbl_SectorLocation.Text = "S1"
        Me.lbl_SectorLocation.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 75.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_SectorLocation, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lbl_Status, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.pnl_CarNumberAndTime, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1244, 777)
        Me.TableLayoutPanel1.TabIndex = 6
        '
        'pnl_CarNumberAndTime
        '
        Me.pnl_CarNumberAndTime.Controls.Add(Me.TableLayoutPanel2)
        Me.pnl_CarNumberAndTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl_CarNumberAndTime.Location = New System.Drawing.Point(314, 3)
        Me.pnl_CarNumberAndTime.Name = "pnl_CarNumberAndTime"
        Me.TableLayoutPanel1.SetRowSpan(Me.pnl_CarNumberAndTime, 2)
        Me.pnl_CarNumberAndTime.Size = New System.Drawing.Size(927, 771)
        Me.pnl_CarNumberAndTime.TabIndex = 1
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.lbl_LapTime, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.lbl_CarNumber, 0, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(927, 771)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'lbl_LapTime
        '
        Me.lbl_LapTime.AutoSize = True
        Me.lbl_LapTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_LapTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 117.7439!)
        Me.lbl_LapTime.Location = New System.Drawing.Point(0, 385)
        Me.lbl_LapTime.Margin = New System.Windows.Forms.Padding(0)
        Me.lbl_LapTime.Name = "lbl_LapTime"
        Me.lbl_LapTime.ReferenceText = ""
        Me.lbl_LapTime.Size = New System.Drawing.Size(927, 386)
        Me.lbl_LapTime.TabIndex = 2
        Me.lbl_LapTime.Text = "00:00:00"
        Me.lbl_LapTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_CarNumber
        '
        Me.lbl_CarNumber.AutoSize = True
        Me.lbl_CarNumber.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl_CarNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 206.7692!)
        Me.lbl_CarNumber.Location = New System.Drawing.Point(0, 0)
        Me.lbl_CarNumber.Margin = New System.Windows.Forms.Padding(0)
        Me.lbl_CarNumber.Name = "lbl_CarNumber"
        Me.lbl_CarNumber.ReferenceText = ""
        Me.lbl_CarNumber.Size = New System.Drawing.Size(927, 385)
        Me.lbl_CarNumber.TabIndex = 1
        Me.lbl_CarNumber.Text = "24"
        Me.lbl_CarNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CarStopwatch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RibbonBar2)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "CarStopwatch"
        Me.Size = New System.Drawing.Size(1244, 777)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.pnl_CarNumberAndTime.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RibbonBar2 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_CarNumber As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents LayoutGroup1 As DevComponents.DotNetBar.Layout.LayoutGroup
    Friend WithEvents LayoutSpacerItem1 As DevComponents.DotNetBar.Layout.LayoutSpacerItem
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lbl_SectorLocation As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_Status As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents pnl_CarNumberAndTime As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lbl_LapTime As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents lbl_CarNumber As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents chb_PitCountdown As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_TimeToPitStall As DevComponents.DotNetBar.TextBoxItem
End Class
