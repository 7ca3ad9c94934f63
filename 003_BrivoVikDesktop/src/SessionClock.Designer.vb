<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SessionClock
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
        Me.components = New System.ComponentModel.Container()
        Me.Label1 = New BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(Me.components)
        Me.RibbonBar2 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_UserSuppliedTimeRemaining = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_AudibleWarningForStatusChange = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer25 = New DevComponents.DotNetBar.ItemContainer()
        Me.lbl_SessionLength = New DevComponents.DotNetBar.LabelItem()
        Me.tb_RaceDurationHours = New DevComponents.DotNetBar.TextBoxItem()
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem()
        Me.tb_RaceDurationMinutes = New DevComponents.DotNetBar.TextBoxItem()
        Me.ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.cmb_ClockModes = New DevComponents.DotNetBar.ComboBoxItem()
        Me.ItemContainer5 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_AutoClockMode = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer7 = New DevComponents.DotNetBar.ItemContainer()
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
        Me.RibbonBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1, Me.ItemContainer4})
        Me.RibbonBar2.LicenseKey = "DOTNETBAR-LICENSE-KEY"
        Me.RibbonBar2.Location = New System.Drawing.Point(68, 115)
        Me.RibbonBar2.Name = "RibbonBar2"
        Me.RibbonBar2.Size = New System.Drawing.Size(544, 98)
        Me.RibbonBar2.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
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
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer3, Me.ItemContainer2, Me.ItemContainer25})
        '
        '
        '
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainer3
        '
        '
        '
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_UserSuppliedTimeRemaining})
        '
        '
        '
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_UserSuppliedTimeRemaining
        '
        Me.chb_UserSuppliedTimeRemaining.GlobalItem = False
        Me.chb_UserSuppliedTimeRemaining.Name = "chb_UserSuppliedTimeRemaining"
        Me.chb_UserSuppliedTimeRemaining.Text = "User Supplied Time Remaining"
        '
        'ItemContainer2
        '
        '
        '
        '
        Me.ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer2.Name = "ItemContainer2"
        Me.ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_AudibleWarningForStatusChange})
        '
        '
        '
        Me.ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_AudibleWarningForStatusChange
        '
        Me.chb_AudibleWarningForStatusChange.GlobalItem = False
        Me.chb_AudibleWarningForStatusChange.Name = "chb_AudibleWarningForStatusChange"
        Me.chb_AudibleWarningForStatusChange.Text = "Audible Warning Enabled"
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
        Me.ItemContainer25.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_SessionLength, Me.tb_RaceDurationHours, Me.LabelItem1, Me.tb_RaceDurationMinutes})
        '
        '
        '
        Me.ItemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'lbl_SessionLength
        '
        Me.lbl_SessionLength.Name = "lbl_SessionLength"
        Me.lbl_SessionLength.Text = "Race Duration (HH:MM)"
        Me.lbl_SessionLength.Width = 130
        '
        'tb_RaceDurationHours
        '
        Me.tb_RaceDurationHours.GlobalItem = False
        Me.tb_RaceDurationHours.Name = "tb_RaceDurationHours"
        Me.tb_RaceDurationHours.Text = "TextBoxItem2"
        Me.tb_RaceDurationHours.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_RaceDurationHours.TextBoxWidth = 30
        '
        '
        '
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
        '
        '
        '
        Me.tb_RaceDurationMinutes.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'ItemContainer4
        '
        '
        '
        '
        Me.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer4.ItemSpacing = 2
        Me.ItemContainer4.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer4.Name = "ItemContainer4"
        Me.ItemContainer4.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer6, Me.ItemContainer5, Me.ItemContainer7})
        '
        '
        '
        Me.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer4.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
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
        Me.cmb_ClockModes.ComboWidth = 100
        Me.cmb_ClockModes.DropDownHeight = 106
        Me.cmb_ClockModes.GlobalItem = False
        Me.cmb_ClockModes.Name = "cmb_ClockModes"
        Me.cmb_ClockModes.Text = "ComboBoxItem1"
        '
        'ItemContainer5
        '
        '
        '
        '
        Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer5.Name = "ItemContainer5"
        Me.ItemContainer5.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_AutoClockMode})
        '
        '
        '
        Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_AutoClockMode
        '
        Me.chb_AutoClockMode.GlobalItem = False
        Me.chb_AutoClockMode.Name = "chb_AutoClockMode"
        Me.chb_AutoClockMode.Text = "Clock Mode Auto"
        '
        'ItemContainer7
        '
        '
        '
        '
        Me.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer7.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.ItemContainer7.ItemSpacing = -2
        Me.ItemContainer7.Name = "ItemContainer7"
        '
        '
        '
        Me.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'SessionClock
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
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_UserSuppliedTimeRemaining As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer25 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents lbl_SessionLength As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_RaceDurationHours As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_RaceDurationMinutes As DevComponents.DotNetBar.TextBoxItem
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_AudibleWarningForStatusChange As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer5 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents cmb_ClockModes As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents ItemContainer7 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_AutoClockMode As DevComponents.DotNetBar.CheckBoxItem
End Class
