<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LapOverview
    Inherits LapOverviewDesignable

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
        Me.components = New System.ComponentModel.Container()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer233 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ShowCarColours = New DevComponents.DotNetBar.CheckBoxItem()
        Me.CheckBoxItem3 = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_IndividualBestLapColouring = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ShowPitStops = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chb_ColourInOutLaps = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer01 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer9 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ShowInOutLaps = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer10 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer5 = New DevComponents.DotNetBar.ItemContainer()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_ColourLapsAsHeatMap = New DevComponents.DotNetBar.CheckBoxItem()
        Me.CheckBoxItem1 = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer8 = New DevComponents.DotNetBar.ItemContainer()
        Me.chb_HeatMapOverall = New DevComponents.DotNetBar.CheckBoxItem()
        Me.CheckBoxItem4 = New DevComponents.DotNetBar.CheckBoxItem()
        Me.ItemContainer25 = New DevComponents.DotNetBar.ItemContainer()
        Me.LabelItem71 = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem7 = New DevComponents.DotNetBar.LabelItem()
        Me.tb_LowerThresholdForRedInHeatMap = New BrivoVik.WinFormsControls.HHTextBoxItem(Me.components)
        Me.SuspendLayout()
        '
        'RaceBoundItems1.rbn_1
        '
        Me.rbn_1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1, Me.ItemContainer01, Me.ItemContainer5})
        Me.rbn_1.Location = New System.Drawing.Point(28, 199)
        Me.rbn_1.Size = New System.Drawing.Size(1404, 100)
        Me.rbn_1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer1
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.ItemSpacing = 4
        Me.ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer233, Me.ItemContainer4})
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer233
        '
        Me.ItemContainer233.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer233.Name = "ItemContainer233"
        Me.ItemContainer233.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowCarColours})
        Me.ItemContainer233.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowCarColours
        '
        Me.chb_ShowCarColours.GlobalItem = False
        Me.chb_ShowCarColours.Name = "chb_ShowCarColours"
        Me.chb_ShowCarColours.Text = "Show Car Colours"
        '
        'CheckBoxItem3
        '
        Me.CheckBoxItem3.Name = "CheckBoxItem3"
        Me.CheckBoxItem3.Text = "Colour Laps as Heat Map"
        '
        'ItemContainer4
        '
        Me.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer4.Name = "ItemContainer4"
        Me.ItemContainer4.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_IndividualBestLapColouring})
        Me.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_IndividualBestLapColouring
        '
        Me.chb_IndividualBestLapColouring.GlobalItem = False
        Me.chb_IndividualBestLapColouring.Name = "chb_IndividualBestLapColouring"
        Me.chb_IndividualBestLapColouring.Text = "Individual Best Lap Colouring"
        '
        'ItemContainer3
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowPitStops})
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowPitStops
        '
        Me.chb_ShowPitStops.GlobalItem = False
        Me.chb_ShowPitStops.Name = "chb_ShowPitStops"
        Me.chb_ShowPitStops.Text = "Show Pit Stops"
        '
        'chb_ColourInOutLaps
        '
        Me.chb_ColourInOutLaps.GlobalItem = False
        Me.chb_ColourInOutLaps.Name = "chb_ColourInOutLaps"
        Me.chb_ColourInOutLaps.Text = "Colour In/Out Laps"
        '
        'ItemContainer01
        '
        Me.ItemContainer01.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer01.ItemSpacing = 4
        Me.ItemContainer01.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer01.Name = "ItemContainer01"
        Me.ItemContainer01.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer9, Me.ItemContainer10, Me.ItemContainer3})
        Me.ItemContainer01.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer9
        '
        Me.ItemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer9.Name = "ItemContainer9"
        Me.ItemContainer9.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowInOutLaps})
        Me.ItemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowInOutLaps
        '
        Me.chb_ShowInOutLaps.GlobalItem = False
        Me.chb_ShowInOutLaps.Name = "chb_ShowInOutLaps"
        Me.chb_ShowInOutLaps.Text = "Show In/Out Laps"
        '
        'ItemContainer10
        '
        Me.ItemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer10.Name = "ItemContainer10"
        Me.ItemContainer10.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ColourInOutLaps})
        Me.ItemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer5
        '
        Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer5.ItemSpacing = 4
        Me.ItemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer5.Name = "ItemContainer5"
        Me.ItemContainer5.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer6, Me.ItemContainer8, Me.ItemContainer25})
        Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer6
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.Name = "ItemContainer6"
        Me.ItemContainer6.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ColourLapsAsHeatMap})
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ColourLapsAsHeatMap
        '
        Me.chb_ColourLapsAsHeatMap.GlobalItem = False
        Me.chb_ColourLapsAsHeatMap.Name = "chb_ColourLapsAsHeatMap"
        Me.chb_ColourLapsAsHeatMap.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.CheckBoxItem1})
        Me.chb_ColourLapsAsHeatMap.Text = "Colour Laps as Heat Map (Per Stint)"
        '
        'CheckBoxItem1
        '
        Me.CheckBoxItem1.Name = "CheckBoxItem1"
        Me.CheckBoxItem1.Text = "Colour Laps as Heat Map"
        '
        'ItemContainer8
        '
        Me.ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer8.Name = "ItemContainer8"
        Me.ItemContainer8.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_HeatMapOverall})
        Me.ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_HeatMapOverall
        '
        Me.chb_HeatMapOverall.GlobalItem = False
        Me.chb_HeatMapOverall.Name = "chb_HeatMapOverall"
        Me.chb_HeatMapOverall.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.CheckBoxItem4})
        Me.chb_HeatMapOverall.Text = "Colour Laps as Heat Map (All Laps)"
        '
        'CheckBoxItem4
        '
        Me.CheckBoxItem4.Name = "CheckBoxItem4"
        Me.CheckBoxItem4.Text = "Colour Laps as Heat Map"
        '
        'ItemContainer25
        '
        Me.ItemContainer25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer25.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Right
        Me.ItemContainer25.Name = "ItemContainer25"
        Me.ItemContainer25.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem71, Me.tb_LowerThresholdForRedInHeatMap})
        Me.ItemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem71
        '
        Me.LabelItem71.Name = "LabelItem71"
        Me.LabelItem71.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem7})
        Me.LabelItem71.Text = "Lower Threshold for Red (%)"
        Me.LabelItem71.Width = 150
        '
        'LabelItem7
        '
        Me.LabelItem7.Name = "LabelItem7"
        Me.LabelItem7.Text = "Race Duration (hrs)"
        Me.LabelItem7.Width = 150
        '
        'tb_LowerThresholdForRedInHeatMap
        '
        Me.tb_LowerThresholdForRedInHeatMap.AllowNegativeValues = False
        Me.tb_LowerThresholdForRedInHeatMap.GlobalItem = False
        Me.tb_LowerThresholdForRedInHeatMap.Name = "tb_LowerThresholdForRedInHeatMap"
        Me.tb_LowerThresholdForRedInHeatMap.NumericValuesOnly = True
        Me.tb_LowerThresholdForRedInHeatMap.Text = "TextBoxItem2"
        Me.tb_LowerThresholdForRedInHeatMap.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tb_LowerThresholdForRedInHeatMap.TextBoxWidth = 50
        Me.tb_LowerThresholdForRedInHeatMap.ValidateOnEnterPress = True
        Me.tb_LowerThresholdForRedInHeatMap.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'LapOverview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.HorizontalResolution = 15.865714285714287R
        Me.Name = "LapOverview"
        Me.Size = New System.Drawing.Size(1480, 539)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer01 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer233 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ShowCarColours As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents chb_ColourInOutLaps As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ShowPitStops As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_IndividualBestLapColouring As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer5 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ColourLapsAsHeatMap As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer25 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents LabelItem71 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents tb_LowerThresholdForRedInHeatMap As BrivoVik.WinFormsControls.HHTextBoxItem
    Friend WithEvents CheckBoxItem1 As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents CheckBoxItem3 As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents LabelItem7 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents ItemContainer8 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_HeatMapOverall As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents CheckBoxItem4 As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents ItemContainer9 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents ItemContainer10 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents chb_ShowInOutLaps As DevComponents.DotNetBar.CheckBoxItem
End Class
