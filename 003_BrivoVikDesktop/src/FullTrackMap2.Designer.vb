Partial Class FullTrackMap2
    Inherits BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it Using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        rbn_ContourLabels = New DevComponents.DotNetBar.RibbonBar()
        rbn_VirtualCar = New DevComponents.DotNetBar.RibbonBar()
        con_FullTrackMapOptions = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer11 = New DevComponents.DotNetBar.ItemContainer()
        LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        cmb_SectorColourMode = New DevComponents.DotNetBar.ComboBoxItem()
        itemContainer20 = New DevComponents.DotNetBar.ItemContainer()
        LabelItem3 = New DevComponents.DotNetBar.LabelItem()
        tb_HeatMapReferenceCar = New DevComponents.DotNetBar.TextBoxItem()
        cmb_HeatModeRefCar = New DevComponents.DotNetBar.ComboBoxItem()
        ItemContainer8 = New DevComponents.DotNetBar.ItemContainer()
        LabelItem5 = New DevComponents.DotNetBar.LabelItem()
        tb_HeatMapDeltaCar = New DevComponents.DotNetBar.TextBoxItem()
        tb_VirtualCarAvgLT = New DevComponents.DotNetBar.TextBoxItem()
        tb_ReferenceCar = New DevComponents.DotNetBar.TextBoxItem()
        cmb_HeatModeDeltaCar = New DevComponents.DotNetBar.ComboBoxItem()
        ItemContainer26 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer15 = New DevComponents.DotNetBar.ItemContainer()
        chb_SectorLabels = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer16 = New DevComponents.DotNetBar.ItemContainer()
        chb_CornerLabels = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer27 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowHeatMapValues = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer28 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowHeatMapValuesAsPercent = New DevComponents.DotNetBar.CheckBoxItem()
        con_FullTrackMapOptions2 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer17 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowMarshalSectors = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer18 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowMarshalSectorLabels = New DevComponents.DotNetBar.CheckBoxItem()
        itemContainer10 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowSlowZoneSectors = New DevComponents.DotNetBar.CheckBoxItem()
        itemContainer19 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowSlowZoneSectorLabels = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer29 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer30 = New DevComponents.DotNetBar.ItemContainer()
        LabelItem4 = New DevComponents.DotNetBar.LabelItem()
        lbl_VirtualCarAvgLT = New DevComponents.DotNetBar.LabelItem()
        cmb_CarPositionMode = New DevComponents.DotNetBar.ComboBoxItem()
        ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowHeatMapValuesOnTrack = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        rbn_RotationAndScaling = New DevComponents.DotNetBar.RibbonBar()
        ItemContainer33 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer44 = New DevComponents.DotNetBar.ItemContainer()
        sli_TrackRotation = New DevComponents.DotNetBar.SliderItem()
        ItemContainer9 = New DevComponents.DotNetBar.ItemContainer()
        sli_XScale = New DevComponents.DotNetBar.SliderItem()
        ItemContainer21 = New DevComponents.DotNetBar.ItemContainer()
        sli_YScale = New DevComponents.DotNetBar.SliderItem()
        ItemContainer23 = New DevComponents.DotNetBar.ItemContainer()
        btn_ResetTrackAppearance = New DevComponents.DotNetBar.ButtonItem()
        ItemContainer24 = New DevComponents.DotNetBar.ItemContainer()
        sli_CarScaling = New DevComponents.DotNetBar.SliderItem()
        sli_RefCarScaling = New DevComponents.DotNetBar.SliderItem()
        sli_ArrowSize = New DevComponents.DotNetBar.SliderItem()
        sli_CornerScaling = New DevComponents.DotNetBar.SliderItem()
        sli_SectorLabelSize = New DevComponents.DotNetBar.SliderItem()
        ItemContainer13 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer22 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainerFocusCar = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer31 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer333 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer334 = New DevComponents.DotNetBar.ItemContainer()
        sli_Zoom = New DevComponents.DotNetBar.SliderItem()
        chb_FocusOnCarRef = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer25 = New DevComponents.DotNetBar.ItemContainer()
        chb_HighlightClass = New DevComponents.DotNetBar.CheckBoxItem()
        chb_ShowStoppedCars = New DevComponents.DotNetBar.CheckBoxItem()
        tb_HighlightClass = New DevComponents.DotNetBar.TextBoxItem()
        chb_HighlightLeaders = New DevComponents.DotNetBar.CheckBoxItem()
        tb_ShowExtra = New DevComponents.DotNetBar.Controls.TextBoxX()
        btn_ShowExtra = New DevComponents.DotNetBar.ButtonX()
        lbl_ShowExtra = New DevComponents.DotNetBar.LabelX()
        chb_HighlightLeadersUnderYellow = New DevComponents.DotNetBar.CheckBoxItem()
        chb_ShowDeployAndRegenValues = New DevComponents.DotNetBar.CheckBoxItem()
        ItemContainer335 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer336 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer337 = New DevComponents.DotNetBar.ItemContainer()
        chb_ShowVirtualCar = New DevComponents.DotNetBar.CheckBoxItem()
        chb_ShowVirtualCarLapOnDot = New DevComponents.DotNetBar.CheckBoxItem()
        chb_ShowVirtualCarLapTopLeft = New DevComponents.DotNetBar.CheckBoxItem()
        MyBase.SuspendLayout()
        '
        'RibbonBar2
        '
        Me.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.Location = New System.Drawing.Point(146, 135)
        Me.RibbonBar2.Size = New System.Drawing.Size(813, 98)
        Me.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer5
        '
        Me.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer6
        '
        Me.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer7
        '
        Me.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer12
        '
        Me.ItemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer12.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer25, Me.chb_HighlightLeaders, Me.chb_ShowStoppedCars})
        Me.ItemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer14
        '
        Me.ItemContainer14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer14.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'itc_RadarLine
        '
        Me.itc_RadarLine.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itc_RadarLine.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'itemContainer2
        '
        Me.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'rbn_ContourLabels
        '
        Me.rbn_ContourLabels.AutoOverflowEnabled = True
        Me.rbn_ContourLabels.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_ContourLabels.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_ContourLabels.ContainerControlProcessDialogKey = True
        Me.rbn_ContourLabels.DragDropSupport = True
        Me.rbn_ContourLabels.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.con_FullTrackMapOptions, Me.ItemContainer26, Me.con_FullTrackMapOptions2, Me.ItemContainer29})
        Me.rbn_ContourLabels.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_ContourLabels.Location = New System.Drawing.Point(146, 240)
        Me.rbn_ContourLabels.Name = "rbn_ContourLabels"
        Me.rbn_ContourLabels.Size = New System.Drawing.Size(787, 107)
        Me.rbn_ContourLabels.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.rbn_ContourLabels.TabIndex = 11
        Me.rbn_ContourLabels.Text = "Contour Labels"
        Me.rbn_ContourLabels.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_ContourLabels.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'rbn_VirtualCar
        '
        Me.rbn_VirtualCar.AutoOverflowEnabled = True
        Me.rbn_VirtualCar.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_VirtualCar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_VirtualCar.ContainerControlProcessDialogKey = True
        Me.rbn_VirtualCar.DragDropSupport = True
        Me.rbn_VirtualCar.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer333})
        Me.rbn_VirtualCar.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_VirtualCar.Location = New System.Drawing.Point(146, 240)
        Me.rbn_VirtualCar.Name = " rbn_VirtualCar"
        Me.rbn_VirtualCar.Size = New System.Drawing.Size(787, 107)
        Me.rbn_VirtualCar.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.rbn_VirtualCar.TabIndex = 11
        Me.rbn_VirtualCar.Text = "Virtual Car"
        Me.rbn_VirtualCar.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_VirtualCar.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'con_FullTrackMapOptions
        '
        Me.con_FullTrackMapOptions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.con_FullTrackMapOptions.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.con_FullTrackMapOptions.Name = "con_FullTrackMapOptions"
        Me.con_FullTrackMapOptions.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer11, Me.itemContainer20, Me.ItemContainer8})
        Me.con_FullTrackMapOptions.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.con_FullTrackMapOptions.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainer11
        '
        Me.ItemContainer11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer11.Name = "ItemContainer11"
        Me.ItemContainer11.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem2, Me.cmb_SectorColourMode})
        Me.ItemContainer11.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem2
        '
        Me.LabelItem2.Name = "LabelItem2"
        Me.LabelItem2.Text = "Colour Mode:"
        Me.LabelItem2.Width = 75
        '
        'cmb_SectorColourMode
        '
        Me.cmb_SectorColourMode.ComboWidth = 120
        Me.cmb_SectorColourMode.DropDownHeight = 106
        Me.cmb_SectorColourMode.GlobalItem = False
        Me.cmb_SectorColourMode.Name = "cmb_SectorColourMode"
        Me.cmb_SectorColourMode.Text = "ComboBoxItem1"
        '
        'itemContainer20
        '
        Me.itemContainer20.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itemContainer20.Name = "itemContainer20"
        Me.itemContainer20.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem3, Me.tb_HeatMapReferenceCar, Me.cmb_HeatModeRefCar})
        Me.itemContainer20.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem3
        '
        Me.LabelItem3.Name = "LabelItem3"
        Me.LabelItem3.Text = "Reference:"
        Me.LabelItem3.Width = 75
        '
        'tb_HeatMapReferenceCar
        '
        Me.tb_HeatMapReferenceCar.GlobalItem = False
        Me.tb_HeatMapReferenceCar.Name = "tb_HeatMapReferenceCar"
        Me.tb_HeatMapReferenceCar.TextBoxWidth = 50
        Me.tb_HeatMapReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'cmb_HeatModeRefCar
        '
        Me.cmb_HeatModeRefCar.ComboWidth = 65
        Me.cmb_HeatModeRefCar.DropDownHeight = 106
        Me.cmb_HeatModeRefCar.GlobalItem = False
        Me.cmb_HeatModeRefCar.Name = "cmb_HeatModeRefCar"
        Me.cmb_HeatModeRefCar.Text = "ComboBoxItem1"
        '
        'ItemContainer8
        '
        Me.ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer8.Name = "ItemContainer8"
        Me.ItemContainer8.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem5, Me.tb_HeatMapDeltaCar, Me.cmb_HeatModeDeltaCar})
        Me.ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem5
        '
        Me.LabelItem5.Name = "LabelItem5"
        Me.LabelItem5.Text = "Heat Map Car:"
        Me.LabelItem5.Width = 75
        '
        'tb_HeatMapDeltaCar
        '
        Me.tb_HeatMapDeltaCar.GlobalItem = False
        Me.tb_HeatMapDeltaCar.Name = "tb_HeatMapDeltaCar"
        Me.tb_HeatMapDeltaCar.TextBoxWidth = 50
        Me.tb_HeatMapDeltaCar.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'cmb_HeatModeDeltaCar
        '
        Me.cmb_HeatModeDeltaCar.ComboWidth = 65
        Me.cmb_HeatModeDeltaCar.DropDownHeight = 106
        Me.cmb_HeatModeDeltaCar.GlobalItem = False
        Me.cmb_HeatModeDeltaCar.Name = "cmb_HeatModeDeltaCar"
        Me.cmb_HeatModeDeltaCar.Text = "ComboBoxItem1"
        '
        'tb_VirtualCarAvgLT
        '
        Me.tb_VirtualCarAvgLT.GlobalItem = False
        Me.tb_VirtualCarAvgLT.Name = "tb_VirtualCarAvgLT"
        Me.tb_VirtualCarAvgLT.TextBoxWidth = 50
        Me.tb_VirtualCarAvgLT.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'ItemContainer26
        '
        Me.ItemContainer26.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer26.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer26.Name = "ItemContainer26"
        Me.ItemContainer26.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer15, Me.ItemContainer16, Me.ItemContainer27, Me.ItemContainer28})
        Me.ItemContainer26.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer26.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainer15
        '
        Me.ItemContainer15.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer15.Name = "ItemContainer15"
        Me.ItemContainer15.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_SectorLabels})
        Me.ItemContainer15.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_SectorLabels
        '
        Me.chb_SectorLabels.GlobalItem = False
        Me.chb_SectorLabels.Name = "chb_SectorLabels"
        Me.chb_SectorLabels.Text = "Show Sector Labels"
        '
        'ItemContainer16
        '
        Me.ItemContainer16.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer16.Name = "ItemContainer16"
        Me.ItemContainer16.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_CornerLabels})
        Me.ItemContainer16.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_CornerLabels
        '
        Me.chb_CornerLabels.GlobalItem = False
        Me.chb_CornerLabels.Name = "chb_CornerLabels"
        Me.chb_CornerLabels.Text = "Show Corner Labels"
        '
        'ItemContainer27
        '
        Me.ItemContainer27.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer27.Name = "ItemContainer27"
        Me.ItemContainer27.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowHeatMapValues})
        Me.ItemContainer27.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowHeatMapValues
        '
        Me.chb_ShowHeatMapValues.GlobalItem = False
        Me.chb_ShowHeatMapValues.Name = "chb_ShowHeatMapValues"
        Me.chb_ShowHeatMapValues.Text = "Show Heat Map Values"
        '
        'ItemContainer28
        '
        Me.ItemContainer28.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer28.Name = "ItemContainer28"
        Me.ItemContainer28.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowHeatMapValuesAsPercent})
        Me.ItemContainer28.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowHeatMapValuesAsPercent
        '
        Me.chb_ShowHeatMapValuesAsPercent.GlobalItem = False
        Me.chb_ShowHeatMapValuesAsPercent.Name = "chb_ShowHeatMapValuesAsPercent"
        Me.chb_ShowHeatMapValuesAsPercent.Text = "Show Heat Map Values As Percent"
        '
        'con_FullTrackMapOptions2
        '
        Me.con_FullTrackMapOptions2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.con_FullTrackMapOptions2.ItemSpacing = 0
        Me.con_FullTrackMapOptions2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.con_FullTrackMapOptions2.Name = "con_FullTrackMapOptions2"
        Me.con_FullTrackMapOptions2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer17, Me.ItemContainer18, Me.itemContainer10, Me.itemContainer19})
        Me.con_FullTrackMapOptions2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.con_FullTrackMapOptions2.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        '
        'ItemContainer17
        '
        Me.ItemContainer17.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer17.Name = "ItemContainer17"
        Me.ItemContainer17.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowMarshalSectors})
        Me.ItemContainer17.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowMarshalSectors
        '
        Me.chb_ShowMarshalSectors.GlobalItem = False
        Me.chb_ShowMarshalSectors.Name = "chb_ShowMarshalSectors"
        Me.chb_ShowMarshalSectors.Text = "Show Marshal Sectors"
        '
        'ItemContainer18
        '
        Me.ItemContainer18.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer18.Name = "ItemContainer18"
        Me.ItemContainer18.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowMarshalSectorLabels})
        Me.ItemContainer18.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowMarshalSectorLabels
        '
        Me.chb_ShowMarshalSectorLabels.GlobalItem = False
        Me.chb_ShowMarshalSectorLabels.Name = "chb_ShowMarshalSectorLabels"
        Me.chb_ShowMarshalSectorLabels.Text = "Show Marshal Sector Labels"
        '
        'itemContainer10
        '
        Me.itemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itemContainer10.Name = "itemContainer10"
        Me.itemContainer10.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowSlowZoneSectors})
        Me.itemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowSlowZoneSectors
        '
        Me.chb_ShowSlowZoneSectors.GlobalItem = False
        Me.chb_ShowSlowZoneSectors.Name = "chb_ShowSlowZoneSectors"
        Me.chb_ShowSlowZoneSectors.Text = "Show Slow Zone Sectors"
        '
        'itemContainer19
        '
        Me.itemContainer19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.itemContainer19.Name = "itemContainer19"
        Me.itemContainer19.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowSlowZoneSectorLabels})
        Me.itemContainer19.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowSlowZoneSectorLabels
        '
        Me.chb_ShowSlowZoneSectorLabels.GlobalItem = False
        Me.chb_ShowSlowZoneSectorLabels.Name = "chb_ShowSlowZoneSectorLabels"
        Me.chb_ShowSlowZoneSectorLabels.Text = "Show Slow Zone Sector Labels"
        '
        'ItemContainer29
        '
        Me.ItemContainer29.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer29.ItemSpacing = 0
        Me.ItemContainer29.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer29.Name = "ItemContainer29"
        Me.ItemContainer29.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer30, Me.ItemContainer1, Me.ItemContainer3, Me.ItemContainer4})
        Me.ItemContainer29.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer30
        '
        Me.ItemContainer30.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer30.Name = "ItemContainer30"
        Me.ItemContainer30.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem4, Me.cmb_CarPositionMode})
        Me.ItemContainer30.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'LabelItem4
        '
        Me.LabelItem4.Name = "LabelItem4"
        Me.LabelItem4.Text = "Car Position Mode:"
        '
        'cmb_CarPositionMode
        '
        Me.cmb_CarPositionMode.ComboWidth = 120
        Me.cmb_CarPositionMode.DropDownHeight = 106
        Me.cmb_CarPositionMode.GlobalItem = False
        Me.cmb_CarPositionMode.Name = "cmb_CarPositionMode"
        Me.cmb_CarPositionMode.Text = "ComboBoxItem1"
        '
        'lbl_VirtualCarAvgLT
        '
        Me.lbl_VirtualCarAvgLT.Name = "lbl_VirtualCarAvgLT"
        Me.lbl_VirtualCarAvgLT.Text = "Virtual Car Avg LT: "
        '
        'ItemContainer1
        '
        Me.ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowHeatMapValuesOnTrack})
        Me.ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_ShowHeatMapValuesOnTrack
        '
        Me.chb_ShowHeatMapValuesOnTrack.GlobalItem = False
        Me.chb_ShowHeatMapValuesOnTrack.Name = "chb_ShowHeatMapValuesOnTrack"
        Me.chb_ShowHeatMapValuesOnTrack.Text = "Show Heat Map Values On Track"
        '
        'ItemContainer3
        '
        Me.ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {})
        Me.ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer4
        '
        Me.ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer4.Name = "ItemContainer4"
        Me.ItemContainer4.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_HighlightLeadersUnderYellow})
        Me.ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'rbn_RotationAndScaling
        '
        Me.rbn_RotationAndScaling.AutoOverflowEnabled = True
        Me.rbn_RotationAndScaling.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_RotationAndScaling.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_RotationAndScaling.ContainerControlProcessDialogKey = True
        Me.rbn_RotationAndScaling.DragDropSupport = True
        Me.rbn_RotationAndScaling.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer33, Me.ItemContainer24, Me.ItemContainer22})
        Me.rbn_RotationAndScaling.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.rbn_RotationAndScaling.Location = New System.Drawing.Point(496, 354)
        Me.rbn_RotationAndScaling.Name = "rbn_RotationAndScaling"
        Me.rbn_RotationAndScaling.Size = New System.Drawing.Size(594, 104)
        Me.rbn_RotationAndScaling.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.rbn_RotationAndScaling.TabIndex = 13
        Me.rbn_RotationAndScaling.Text = "Rotation and Scaling"
        Me.rbn_RotationAndScaling.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rbn_RotationAndScaling.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer33
        '
        Me.ItemContainer33.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer33.ItemSpacing = 4
        Me.ItemContainer33.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer33.Name = "ItemContainer33"
        Me.ItemContainer33.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer44, Me.ItemContainer9, Me.ItemContainer21, Me.ItemContainer23})
        Me.ItemContainer33.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer44
        '
        Me.ItemContainer44.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer44.Name = "ItemContainer44"
        Me.ItemContainer44.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.sli_TrackRotation})
        Me.ItemContainer44.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'sli_TrackRotation
        '
        Me.sli_TrackRotation.GlobalItem = False
        Me.sli_TrackRotation.LabelWidth = 50
        Me.sli_TrackRotation.Maximum = 360
        Me.sli_TrackRotation.Name = "sli_TrackRotation"
        Me.sli_TrackRotation.Text = "Rotation"
        Me.sli_TrackRotation.Value = 0
        '
        'ItemContainer9
        '
        Me.ItemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer9.Name = "ItemContainer9"
        Me.ItemContainer9.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.sli_XScale})
        Me.ItemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'sli_XScale
        '
        Me.sli_XScale.GlobalItem = False
        Me.sli_XScale.LabelWidth = 50
        Me.sli_XScale.Maximum = 200
        Me.sli_XScale.Minimum = 1
        Me.sli_XScale.Name = "sli_XScale"
        Me.sli_XScale.Text = "X Scale"
        Me.sli_XScale.Value = 0
        '
        'ItemContainer21
        '
        Me.ItemContainer21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer21.Name = "ItemContainer21"
        Me.ItemContainer21.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.sli_YScale})
        Me.ItemContainer21.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'sli_YScale
        '
        Me.sli_YScale.GlobalItem = False
        Me.sli_YScale.LabelWidth = 50
        Me.sli_YScale.Maximum = 200
        Me.sli_YScale.Minimum = 1
        Me.sli_YScale.Name = "sli_YScale"
        Me.sli_YScale.Text = "Y Scale"
        Me.sli_YScale.Value = 0
        '
        'ItemContainer23
        '
        Me.ItemContainer23.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer23.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        Me.ItemContainer23.Name = "ItemContainer23"
        Me.ItemContainer23.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btn_ResetTrackAppearance})
        Me.ItemContainer23.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'btn_ResetTrackAppearance
        '
        Me.btn_ResetTrackAppearance.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far
        Me.btn_ResetTrackAppearance.Name = "btn_ResetTrackAppearance"
        Me.btn_ResetTrackAppearance.Text = "Reset"
        '
        'ItemContainer24
        '
        Me.ItemContainer24.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer24.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer24.Name = "ItemContainer24"
        Me.ItemContainer24.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.sli_CarScaling, Me.sli_RefCarScaling, Me.sli_ArrowSize, Me.sli_CornerScaling, Me.sli_SectorLabelSize, Me.ItemContainer13})
        Me.ItemContainer24.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'sli_CarScaling
        '
        Me.sli_CarScaling.GlobalItem = False
        Me.sli_CarScaling.LabelWidth = 65
        Me.sli_CarScaling.Maximum = 200
        Me.sli_CarScaling.Minimum = 10
        Me.sli_CarScaling.Name = "sli_CarScaling"
        Me.sli_CarScaling.Text = "Car Scaling"
        Me.sli_CarScaling.Value = 0
        '
        'sli_RefCarScaling
        '
        Me.sli_RefCarScaling.GlobalItem = False
        Me.sli_RefCarScaling.LabelWidth = 65
        Me.sli_RefCarScaling.Maximum = 200
        Me.sli_RefCarScaling.Minimum = 10
        Me.sli_RefCarScaling.Name = "sli_RefCarScaling"
        Me.sli_RefCarScaling.Text = "Ref Car Scaling"
        Me.sli_RefCarScaling.Value = 0
        '
        'sli_ArrowSize
        '
        Me.sli_ArrowSize.GlobalItem = False
        Me.sli_ArrowSize.LabelWidth = 65
        Me.sli_ArrowSize.Maximum = 120
        Me.sli_ArrowSize.Minimum = 30
        Me.sli_ArrowSize.Name = "sli_ArrowSize"
        Me.sli_ArrowSize.Text = "Arrow Size"
        Me.sli_ArrowSize.Value = 30
        '
        'sli_CornerScaling
        '
        Me.sli_CornerScaling.GlobalItem = False
        Me.sli_CornerScaling.LabelWidth = 65
        Me.sli_CornerScaling.Maximum = 30
        Me.sli_CornerScaling.Minimum = 1
        Me.sli_CornerScaling.Name = "sli_CornerScaling"
        Me.sli_CornerScaling.Text = "Corner Size"
        Me.sli_CornerScaling.Value = 5
        '
        'sli_SectorLabelSize
        '
        Me.sli_SectorLabelSize.GlobalItem = False
        Me.sli_SectorLabelSize.LabelWidth = 65
        Me.sli_SectorLabelSize.Maximum = 30
        Me.sli_SectorLabelSize.Minimum = 1
        Me.sli_SectorLabelSize.Name = "sli_SectorLabelSize"
        Me.sli_SectorLabelSize.Text = "Sector Size"
        Me.sli_SectorLabelSize.Value = 5
        '
        'ItemContainer13
        '
        Me.ItemContainer13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer13.Name = "ItemContainer13"
        Me.ItemContainer13.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainerFocusCar
        '
        Me.ItemContainerFocusCar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainerFocusCar.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Horizontal
        Me.ItemContainerFocusCar.Name = "ItemContainerFocusCar"
        Me.ItemContainerFocusCar.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_FocusOnCarRef, Me.tb_ReferenceCar})
        Me.ItemContainerFocusCar.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer22
        '
        Me.ItemContainer22.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer22.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer22.Name = "ItemContainer22"
        Me.ItemContainer22.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer31, Me.ItemContainerFocusCar, Me.chb_ShowDeployAndRegenValues})
        Me.ItemContainer22.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer22.Visible = True
        '
        'ItemContainer31
        '
        Me.ItemContainer31.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer31.Name = "ItemContainer31"
        Me.ItemContainer31.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.sli_Zoom})
        Me.ItemContainer31.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer333
        '
        Me.ItemContainer333.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer333.ItemSpacing = 0
        Me.ItemContainer333.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        Me.ItemContainer333.Name = "ItemContainer333"
        Me.ItemContainer333.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer335, Me.ItemContainer336, Me.ItemContainer337, Me.ItemContainer334})
        Me.ItemContainer333.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer334
        '
        Me.ItemContainer334.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer334.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Horizontal
        Me.ItemContainer334.Name = "ItemContainer334"
        Me.ItemContainer334.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.lbl_VirtualCarAvgLT, Me.tb_VirtualCarAvgLT})
        Me.ItemContainer334.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer335
        '
        Me.ItemContainer335.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer335.Name = "ItemContainer335"
        Me.ItemContainer335.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowVirtualCar})
        Me.ItemContainer335.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer336
        '
        Me.ItemContainer336.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer336.Name = "ItemContainer336"
        Me.ItemContainer336.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowVirtualCarLapOnDot})
        Me.ItemContainer336.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'ItemContainer337
        '
        Me.ItemContainer337.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer337.Name = "ItemContainer337"
        Me.ItemContainer337.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_ShowVirtualCarLapTopLeft})
        Me.ItemContainer337.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'sli_Zoom
        '
        Me.sli_Zoom.GlobalItem = False
        Me.sli_Zoom.LabelWidth = 50
        Me.sli_Zoom.Maximum = 200
        Me.sli_Zoom.Name = "sli_Zoom"
        Me.sli_Zoom.Text = "Zoom"
        Me.sli_Zoom.Value = 0
        '
        'chb_FocusOnCarRef
        '
        Me.chb_FocusOnCarRef.GlobalItem = False
        Me.chb_FocusOnCarRef.Name = "chb_FocusOnCarRef"
        Me.chb_FocusOnCarRef.Text = "Focus On Car"
        '
        'tb_ReferenceCar
        '
        Me.tb_ReferenceCar.GlobalItem = False
        Me.tb_ReferenceCar.Name = "tb_ReferenceCar"
        Me.tb_ReferenceCar.TextBoxWidth = 30
        Me.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'ItemContainer25
        '
        Me.ItemContainer25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ItemContainer25.Name = "ItemContainer25"
        Me.ItemContainer25.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chb_HighlightClass, Me.tb_HighlightClass})
        Me.ItemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        'chb_HighlightClass
        '
        Me.chb_HighlightClass.Name = "chb_HighlightClass"
        Me.chb_HighlightClass.Text = "Highlight Classes:"
        '
        'chb_ShowStoppedCars
        '
        Me.chb_ShowStoppedCars.Name = "chb_ShowStoppedCars"
        Me.chb_ShowStoppedCars.Text = "Show Stopped Cars Arrow"
        '
        'tb_HighlightClass
        '
        Me.tb_HighlightClass.GlobalItem = False
        Me.tb_HighlightClass.Name = "tb_HighlightClass"
        Me.tb_HighlightClass.TextBoxWidth = 100
        Me.tb_HighlightClass.WatermarkColor = System.Drawing.SystemColors.GrayText
        '
        'chb_HighlightLeaders
        '
        Me.chb_HighlightLeaders.Name = "chb_HighlightLeaders"
        Me.chb_HighlightLeaders.Text = "Highlight Class Leaders"
        '
        'tb_ShowExtra
        '
        Me.tb_ShowExtra.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tb_ShowExtra.Border.Class = "TextBoxBorder"
        Me.tb_ShowExtra.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tb_ShowExtra.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_ShowExtra.Location = New System.Drawing.Point(1727, 3)
        Me.tb_ShowExtra.Name = "tb_ShowExtra"
        Me.tb_ShowExtra.PreventEnterBeep = True
        Me.tb_ShowExtra.Size = New System.Drawing.Size(141, 29)
        Me.tb_ShowExtra.TabIndex = 14
        Me.tb_ShowExtra.Visible = False
        '
        'btn_ShowExtra
        '
        Me.btn_ShowExtra.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btn_ShowExtra.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_ShowExtra.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btn_ShowExtra.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_ShowExtra.Location = New System.Drawing.Point(1874, 3)
        Me.btn_ShowExtra.Name = "btn_ShowExtra"
        Me.btn_ShowExtra.Size = New System.Drawing.Size(29, 29)
        Me.btn_ShowExtra.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btn_ShowExtra.TabIndex = 15
        Me.btn_ShowExtra.Text = "+"
        '
        'lbl_ShowExtra
        '
        Me.lbl_ShowExtra.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_ShowExtra.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lbl_ShowExtra.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_ShowExtra.Location = New System.Drawing.Point(1800, 3)
        Me.lbl_ShowExtra.Name = "lbl_ShowExtra"
        Me.lbl_ShowExtra.Size = New System.Drawing.Size(68, 29)
        Me.lbl_ShowExtra.TabIndex = 16
        Me.lbl_ShowExtra.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'chb_HighlightLeadersUnderYellow
        '
        Me.chb_HighlightLeadersUnderYellow.GlobalItem = False
        Me.chb_HighlightLeadersUnderYellow.Name = "chb_HighlightLeadersUnderYellow"
        Me.chb_HighlightLeadersUnderYellow.Text = "Highlight Leaders Under Yellow"
        '
        'chb_ShowDeployAndRegenValues
        '
        Me.chb_ShowDeployAndRegenValues.GlobalItem = False
        Me.chb_ShowDeployAndRegenValues.Name = "chb_ShowDeployAndRegenValues"
        Me.chb_ShowDeployAndRegenValues.Text = "Show deploy and regen"
        Me.chb_ShowDeployAndRegenValues.Margin = New DevComponents.DotNetBar.Padding(0, 0, 10, 0)
        '
        'chb_ShowVirtualCar
        '
        Me.chb_ShowVirtualCar.GlobalItem = False
        Me.chb_ShowVirtualCar.Name = "chb_ShowVirtualCar"
        Me.chb_ShowVirtualCar.Text = "Show virtual finish car"
        '
        'chb_ShowVirtualCarLapOnDot
        '
        Me.chb_ShowVirtualCarLapOnDot.GlobalItem = False
        Me.chb_ShowVirtualCarLapOnDot.Name = "chb_ShowVirtualCarLapOnDot"
        Me.chb_ShowVirtualCarLapOnDot.Text = "Show lap count on dot"
        '
        'chb_ShowVirtualCarLapTopLeft
        '
        Me.chb_ShowVirtualCarLapTopLeft.GlobalItem = False
        Me.chb_ShowVirtualCarLapTopLeft.Name = "chb_ShowVirtualCarLapTopLeft"
        Me.chb_ShowVirtualCarLapTopLeft.Text = "Show lap count top-left"
        '
        'FullTrackMap2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btn_ShowExtra)
        Me.Controls.Add(Me.tb_ShowExtra)
        Me.Controls.Add(Me.rbn_RotationAndScaling)
        Me.Controls.Add(Me.rbn_ContourLabels)
        Me.Controls.Add(Me.lbl_ShowExtra)
        Me.Controls.Add(Me.rbn_VirtualCar)
        Me.Name = "FullTrackMap2"
        Me.Size = New System.Drawing.Size(1906, 970)
        Me.Controls.SetChildIndex(Me.lbl_ShowExtra, 0)
        Me.Controls.SetChildIndex(Me.rbn_ContourLabels, 0)
        Me.Controls.SetChildIndex(Me.rbn_RotationAndScaling, 0)
        Me.Controls.SetChildIndex(Me.tb_ShowExtra, 0)
        Me.Controls.SetChildIndex(Me.btn_ShowExtra, 0)
        Me.Controls.SetChildIndex(Me.RibbonBar2, 0)
        Me.Controls.SetChildIndex(Me.rbn_VirtualCar, 0)
        Me.ResumeLayout(False)

    End Sub

End Class
