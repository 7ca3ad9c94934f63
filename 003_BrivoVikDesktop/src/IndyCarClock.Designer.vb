<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Class IndyCarClock
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label1 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.RibbonBar2 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer25 = New DevComponents.DotNetBar.ItemContainer()
        Me.lbl_SessionMaxTime = New DevComponents.DotNetBar.LabelItem()
        Me.tb_RaceDurationHours = New DevComponents.DotNetBar.TextBoxItem()
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem()
        Me.tb_RaceDurationMinutes = New DevComponents.DotNetBar.TextBoxItem()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.cmb_ClockModes = New DevComponents.DotNetBar.ComboBoxItem()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 92.34066!)
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.ReferenceText = ""
        Me.Label1.Size = New System.Drawing.Size(727, 328)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "00:00:00"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RibbonBar2
        '
        Me.RibbonBar2.AutoOverflowEnabled = True
        '
        '
        '
        Me.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.ContainerControlProcessDialogKey = True
        Me.RibbonBar2.DragDropSupport = True
        Me.RibbonBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1})
        Me.RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonBar2.Location = New System.Drawing.Point(68, 115)
        Me.RibbonBar2.Name = "RibbonBar2"
        Me.RibbonBar2.Size = New System.Drawing.Size(544, 98)
        Me.RibbonBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.RibbonBar2.TabIndex = 4
        Me.RibbonBar2.Text = "Clock Options"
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
        Me.ItemContainer1.ItemSpacing = 2
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer25, Me.ItemContainer6})
        '
        '
        '
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainer25
        '
        '
        '
        '
        Me.ItemContainer25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer25.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.ItemContainer25.ItemSpacing = -2
        Me.ItemContainer25.Name = "ItemContainer25"
        Me.ItemContainer25.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_SessionMaxTime, Me.tb_RaceDurationHours, Me.LabelItem1, Me.tb_RaceDurationMinutes})
        '
        '
        '
        Me.ItemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'lbl_SessionMaxTime
        '
        Me.lbl_SessionMaxTime.Name = "lbl_SessionMaxTime"
        Me.lbl_SessionMaxTime.Text = "Max Session Time (HH:MM)"
        Me.lbl_SessionMaxTime.Width = 150
        '
        'tb_RaceDurationHours
        '
        Me.tb_RaceDurationHours.GlobalItem = False
        Me.tb_RaceDurationHours.Name = "tb_RaceDurationHours"
        Me.tb_RaceDurationHours.Text = "TextBoxItem2"
        Me.tb_RaceDurationHours.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_RaceDurationHours.TextBoxWidth = 30
        Me.tb_RaceDurationHours.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'LabelItem1
        '
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = ":"
        Me.LabelItem1.TextAlignment = System.Drawing.StringAlignment.Center
        Me.LabelItem1.Width = 8
        '
        'tb_RaceDurationMinutes
        '
        Me.tb_RaceDurationMinutes.GlobalItem = False
        Me.tb_RaceDurationMinutes.Name = "tb_RaceDurationMinutes"
        Me.tb_RaceDurationMinutes.Text = "TextBoxItem2"
        Me.tb_RaceDurationMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_RaceDurationMinutes.TextBoxWidth = 30
        Me.tb_RaceDurationMinutes.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'ItemContainer6
        '
        '
        '
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.Name = "ItemContainer6"
        Me.ItemContainer6.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem2, Me.cmb_ClockModes})
        '
        '
        '
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem2
        '
        Me.LabelItem2.Name = "LabelItem2"
        Me.LabelItem2.Text = "Clock Mode"
        '
        'cmb_ClockModes
        '
        Me.cmb_ClockModes.ComboWidth = 150
        Me.cmb_ClockModes.DropDownHeight = 106
        Me.cmb_ClockModes.GlobalItem = False
        Me.cmb_ClockModes.Name = "cmb_ClockModes"
        Me.cmb_ClockModes.Text = "ComboBoxItem1"
        '
        'IndyCarClock
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.Controls.Add(Me.RibbonBar2)
        Me.Controls.Add(Me.Label1)
        Me.Name = "SessionClock"
        Me.Size = New System.Drawing.Size(727, 328)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Label1 As BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText
    Friend WithEvents RibbonBar2 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer25 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents lbl_SessionMaxTime As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_RaceDurationHours As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_RaceDurationMinutes As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cmb_ClockModes As DevComponents.DotNetBar.ComboBoxItem

End Class
