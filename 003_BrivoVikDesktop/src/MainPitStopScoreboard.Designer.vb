<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainPitStopScoreboard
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
        Me.rbn_1 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_CorrectForPitLaneTime = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_UseReverseOrder = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_SetPitstopUnderYellowBetweenBrackets = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer5 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ShowInLapTime = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ShowOutLapTime = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ShowLapNumber = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ShowStopTime = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ShowDriverIn = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ShowDriverOut = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ShowPitInTime = New DevComponents.DotNetBar.CheckBoxItem()
        Me.SuspendLayout()
        '
        'rbn_1
        '
        Me.rbn_1.AutoOverflowEnabled = True
        Me.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.ContainerControlProcessDialogKey = True
        Me.rbn_1.DragDropSupport = True
        Me.rbn_1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1, Me.ItemContainer5, Me.ItemContainer6})
        Me.rbn_1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_1.Location = New System.Drawing.Point(228, 104)
        Me.rbn_1.Name = "rbn_1"
        Me.rbn_1.Size = New System.Drawing.Size(325, 100)
        Me.rbn_1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.rbn_1.TabIndex = 6
        Me.rbn_1.Text = "Options"
        Me.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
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
        Me.ItemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_CorrectForPitLaneTime, Me.chb_UseReverseOrder, Me.chb_SetPitstopUnderYellowBetweenBrackets})
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_CorrectForPitLaneTime
        '
        Me.chb_CorrectForPitLaneTime.GlobalItem = False
        Me.chb_CorrectForPitLaneTime.Name = "chb_CorrectForPitLaneTime"
        Me.chb_CorrectForPitLaneTime.Text = "Correct for pit lane time"
        '
        'chb_UseReverseOrder
        '
        Me.chb_UseReverseOrder.GlobalItem = False
        Me.chb_UseReverseOrder.Name = "chb_UseReverseOrder"
        Me.chb_UseReverseOrder.Text = "Use reverse order"
        '
        'chb_SetPitstopUnderYellowBetweenBrackets
        '
        Me.chb_SetPitstopUnderYellowBetweenBrackets.GlobalItem = False
        Me.chb_SetPitstopUnderYellowBetweenBrackets.Name = "chb_SetPitstopUnderYellowBetweenBrackets"
        Me.chb_SetPitstopUnderYellowBetweenBrackets.Text = "[] for S/C or FCY"
        '
        'ItemContainer4
        '
        Me.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer4.Name = "ItemContainer4"
        Me.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer5
        '
        Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer5.Name = "ItemContainer5"
        Me.ItemContainer5.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowLapNumber, Me.chb_ShowStopTime, Me.chb_ShowOutLapTime, Me.chb_ShowInLapTime})
        Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowInLapTime
        '
        Me.chb_ShowInLapTime.Name = "chb_ShowInLapTime"
        Me.chb_ShowInLapTime.Text = "Show InLap Time"
        '
        'chb_ShowOutLapTime
        '
        Me.chb_ShowOutLapTime.Name = "chb_ShowOutLapTime"
        Me.chb_ShowOutLapTime.Text = "Show OutLapTime"
        '
        'chb_ShowDriverIn
        '
        Me.chb_ShowDriverIn.Name = "chb_ShowDriverIn"
        Me.chb_ShowDriverIn.Text = "Show Driver In"
        '
        'chb_ShowDriverOut
        '
        Me.chb_ShowDriverOut.Name = "chb_ShowDriverOut"
        Me.chb_ShowDriverOut.Text = "Show Driver Out"
        '
        'chb_ShowLapNumber
        '
        Me.chb_ShowLapNumber.Name = "chb_ShowLapNumber"
        Me.chb_ShowLapNumber.Text = "Show Lap Number"
        '
        'chb_ShowStopTime
        '
        Me.chb_ShowStopTime.Name = "chb_ShowStopTime"
        Me.chb_ShowStopTime.Text = "Show Stop Time"
        '
        'ItemContainer6
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer6.Name = "ItemContainer6"
        Me.ItemContainer6.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowPitInTime, Me.chb_ShowDriverIn, Me.chb_ShowDriverOut})
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowPitInTime
        '
        Me.chb_ShowPitInTime.Name = "chb_ShowPitInTime"
        Me.chb_ShowPitInTime.Text = "Show Pit In Time"
        '
        'MainPitStopScoreboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.rbn_1)
        Me.Name = "MainPitStopScoreboard"
        Me.Size = New System.Drawing.Size(575, 308)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents rbn_1 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_CorrectForPitLaneTime As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_UseReverseOrder As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_SetPitstopUnderYellowBetweenBrackets As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer5 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ShowInLapTime As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ShowOutLapTime As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ShowLapNumber As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ShowStopTime As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ShowDriverIn As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ShowDriverOut As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ShowPitInTime As DevComponents.DotNetBar.CheckBoxItem

End Class
