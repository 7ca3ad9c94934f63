namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
{
    partial class GapTrackMapControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(GapTrackMapControl));
            RibbonBar3 = new DevComponents.DotNetBar.RibbonBar();
            itemContainer22 = new DevComponents.DotNetBar.ItemContainer();
            chb_VisualWarningEnabled = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer24 = new DevComponents.DotNetBar.ItemContainer();
            chb_AudibleWarningEnabled = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer25 = new DevComponents.DotNetBar.ItemContainer();
            labelItem2 = new DevComponents.DotNetBar.LabelItem();
            tb_GapThreshold = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            labelItem8 = new DevComponents.DotNetBar.LabelItem();
            tb_GapGradientThreshold = new DevComponents.DotNetBar.TextBoxItem();
            chb_BlueWarningBehind = new DevComponents.DotNetBar.CheckBoxItem();
            chb_ShowTimeBeCatchedByReference = new DevComponents.DotNetBar.CheckBoxItem();
            chb_ShowLineToBeCatchedByReference = new DevComponents.DotNetBar.CheckBoxItem();
            chb_BlueWarningAhead = new DevComponents.DotNetBar.CheckBoxItem();
            chb_UseCarColorAlarm = new DevComponents.DotNetBar.CheckBoxItem();
            RibbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            itemContainer10 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer19 = new DevComponents.DotNetBar.ItemContainer();
            labelItem3 = new DevComponents.DotNetBar.LabelItem();
            tb_ReferenceCar = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer20 = new DevComponents.DotNetBar.ItemContainer();
            labelItem4 = new DevComponents.DotNetBar.LabelItem();
            tb_GapAhead = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer21 = new DevComponents.DotNetBar.ItemContainer();
            labelItem5 = new DevComponents.DotNetBar.LabelItem();
            tb_GapBehind = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer26 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer28 = new DevComponents.DotNetBar.ItemContainer();
            labelItem7 = new DevComponents.DotNetBar.LabelItem();
            tb_TickInterval = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer29 = new DevComponents.DotNetBar.ItemContainer();
            swb_Orientation = new DevComponents.DotNetBar.SwitchButtonItem();
            itemContainer27 = new DevComponents.DotNetBar.ItemContainer();
            labelItem6 = new DevComponents.DotNetBar.LabelItem();
            tb_MapOffset = new DevComponents.DotNetBar.TextBoxItem();
            itemContainer30 = new DevComponents.DotNetBar.ItemContainer();
            itemContainer31 = new DevComponents.DotNetBar.ItemContainer();
            chb_ShowPitStopCar = new DevComponents.DotNetBar.CheckBoxItem();
            itemContainer9 = new DevComponents.DotNetBar.ItemContainer();
            labelItem9 = new DevComponents.DotNetBar.LabelItem();
            tb_NumberOfLapsAheadToShow = new DevComponents.DotNetBar.TextBoxItem();
            btn_editTrackZones = new DevComponents.DotNetBar.ButtonItem();
            this.SuspendLayout();
            // 
            // RibbonBar2
            // 
            // 
            // 
            // 
            this.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer5
            // 
            this.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer6
            // 
            this.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer7
            // 
            this.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer12
            // 
            this.ItemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer14
            // 
            this.ItemContainer14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer14.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itc_RadarLine
            // 
            this.itc_RadarLine.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itc_RadarLine.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer2
            // 
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // RibbonBar3
            // 
            this.RibbonBar3.AutoOverflowEnabled = true;
            // 
            // 
            // 
            this.RibbonBar3.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar3.ContainerControlProcessDialogKey = true;
            this.RibbonBar3.DragDropSupport = true;
            this.RibbonBar3.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer22,
            this.itemContainer1});
            this.RibbonBar3.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.RibbonBar3.Location = new System.Drawing.Point(188, 201);
            this.RibbonBar3.Name = "RibbonBar3";
            this.RibbonBar3.Size = new System.Drawing.Size(446, 98);
            this.RibbonBar3.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.RibbonBar3.TabIndex = 13;
            this.RibbonBar3.Text = "Blue Flag Alarm";
            // 
            // 
            // 
            this.RibbonBar3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar3.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer22
            // 
            // 
            // 
            // 
            this.itemContainer22.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer22.ItemSpacing = 4;
            this.itemContainer22.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer22.Name = "itemContainer22";
            this.itemContainer22.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_VisualWarningEnabled,
            this.itemContainer24,
            this.chb_BlueWarningAhead,
            this.chb_UseCarColorAlarm,
            this.itemContainer2});
            // 
            // 
            // 
            this.itemContainer22.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer22.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Stretch;
            // 
            // btn_editTrackZones
            // 
            this.btn_editTrackZones.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.btn_editTrackZones.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Strategy_48;
            this.btn_editTrackZones.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_editTrackZones.Name = "btn_editTrackZones";
            this.btn_editTrackZones.SubItemsExpandWidth = 14;
            this.btn_editTrackZones.Text = "Edit Track Zones";
            this.btn_editTrackZones.Click += HandleEditTrackZones;
            // 
            // chb_VisualWarningEnabled
            // 
            this.chb_VisualWarningEnabled.GlobalItem = false;
            this.chb_VisualWarningEnabled.Name = "chb_VisualWarningEnabled";
            this.chb_VisualWarningEnabled.Text = "Visual Warning Enabled";
            // 
            // itemContainer24
            // 
            // 
            // 
            // 
            this.itemContainer24.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer24.Name = "itemContainer24";
            this.itemContainer24.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_AudibleWarningEnabled});
            // 
            // 
            // 
            this.itemContainer24.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_AudibleWarningEnabled
            // 
            this.chb_AudibleWarningEnabled.GlobalItem = false;
            this.chb_AudibleWarningEnabled.Name = "chb_AudibleWarningEnabled";
            this.chb_AudibleWarningEnabled.Text = "Audible Warning Enabled";
            // 
            // itemContainer1
            // 
            // 
            // 
            // 
            this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer1.Name = "itemContainer1";
            this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer25,
            this.itemContainer4,
            this.chb_BlueWarningBehind});
            // 
            // 
            // 
            this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer25
            // 
            // 
            // 
            // 
            this.itemContainer25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer25.Name = "itemContainer25";
            this.itemContainer25.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem2,
            this.tb_GapThreshold});
            // 
            // 
            // 
            this.itemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem2
            // 
            this.labelItem2.Name = "labelItem2";
            this.labelItem2.Text = "Gap Threshold [s]";
            // 
            // tb_GapThreshold
            // 
            this.tb_GapThreshold.GlobalItem = false;
            this.tb_GapThreshold.Name = "tb_GapThreshold";
            this.tb_GapThreshold.Text = "textBoxItem1";
            this.tb_GapThreshold.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer4
            // 
            // 
            // 
            // 
            this.itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer4.Name = "itemContainer4";
            this.itemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem8,
            this.tb_GapGradientThreshold});
            // 
            // 
            // 
            this.itemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem8
            // 
            this.labelItem8.Name = "labelItem8";
            this.labelItem8.Text = "Gap Gradient Threshold [s/s]";
            // 
            // tb_GapGradientThreshold
            // 
            this.tb_GapGradientThreshold.GlobalItem = false;
            this.tb_GapGradientThreshold.Name = "tb_GapGradientThreshold";
            this.tb_GapGradientThreshold.Text = "textBoxItem1";
            this.tb_GapGradientThreshold.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // chb_BlueWarningBehind
            // 
            this.chb_BlueWarningBehind.Name = "chb_BlueWarningBehind";
            this.chb_BlueWarningBehind.GlobalItem = false;
            this.chb_BlueWarningBehind.Text = "Cars Behind Warning";
            //
            // chb_ShowTimeBeCatchedByReference
            // 
            this.chb_ShowTimeBeCatchedByReference.Name = "chb_ShowTimeBeCatchedByReference";
            this.chb_ShowTimeBeCatchedByReference.GlobalItem = false;
            this.chb_ShowTimeBeCatchedByReference.Text = "Show time to catch";
            // 
            // chb_ShowLineToBeCatchedByReference
            // 
            this.chb_ShowLineToBeCatchedByReference.Name = "chb_ShowLineToBeCatchedByReference";
            this.chb_ShowLineToBeCatchedByReference.GlobalItem = false;
            this.chb_ShowLineToBeCatchedByReference.Text = "Show line to catch";
            // 
            // chb_BlueWarningAhead
            // 
            this.chb_BlueWarningAhead.Name = "chb_BlueWarningAhead";
            this.chb_BlueWarningAhead.GlobalItem = false;
            this.chb_BlueWarningAhead.Text = "Cars Ahead Warning";
            // 
            // chb_UseCarColorAlarm
            // 
            this.chb_UseCarColorAlarm.Name = "chb_UseCarColorAlarm";
            this.chb_UseCarColorAlarm.GlobalItem = false;
            this.chb_UseCarColorAlarm.Text = "Use Car Color Alarm";
            // 
            // RibbonBar1
            // 
            this.RibbonBar1.AutoOverflowEnabled = true;
            // 
            // 
            // 
            this.RibbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar1.ContainerControlProcessDialogKey = true;
            this.RibbonBar1.DragDropSupport = true;
            this.RibbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer10,
            this.itemContainer26,
            this.itemContainer30,
            this.btn_editTrackZones});
            this.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.RibbonBar1.Location = new System.Drawing.Point(188, 309);
            this.RibbonBar1.Name = "RibbonBar1";
            this.RibbonBar1.Size = new System.Drawing.Size(621, 98);
            this.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.RibbonBar1.TabIndex = 12;
            this.RibbonBar1.Text = "Map Settings";
            // 
            // 
            // 
            this.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer10
            // 
            // 
            // 
            // 
            this.itemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer10.ItemSpacing = 4;
            this.itemContainer10.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer10.Name = "itemContainer10";
            this.itemContainer10.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer19,
            this.itemContainer20,
            this.itemContainer21});
            // 
            // 
            // 
            this.itemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer10.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Stretch;
            // 
            // itemContainer19
            // 
            // 
            // 
            // 
            this.itemContainer19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer19.Name = "itemContainer19";
            this.itemContainer19.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem3,
            this.tb_ReferenceCar});
            // 
            // 
            // 
            this.itemContainer19.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem3
            // 
            this.labelItem3.Name = "labelItem3";
            this.labelItem3.Text = "Reference Car";
            // 
            // tb_ReferenceCar
            // 
            this.tb_ReferenceCar.GlobalItem = false;
            this.tb_ReferenceCar.Name = "tb_ReferenceCar";
            this.tb_ReferenceCar.Text = "textBoxItem1";
            this.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer20
            // 
            // 
            // 
            // 
            this.itemContainer20.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer20.Name = "itemContainer20";
            this.itemContainer20.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem4,
            this.tb_GapAhead});
            // 
            // 
            // 
            this.itemContainer20.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem4
            // 
            this.labelItem4.Name = "labelItem4";
            this.labelItem4.Text = "Max Gap [s]";
            // 
            // tb_GapAhead
            // 
            this.tb_GapAhead.GlobalItem = false;
            this.tb_GapAhead.Name = "tb_GapAhead";
            this.tb_GapAhead.Text = "textBoxItem1";
            this.tb_GapAhead.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer21
            // 
            // 
            // 
            // 
            this.itemContainer21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer21.Name = "itemContainer21";
            this.itemContainer21.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem5,
            this.tb_GapBehind});
            // 
            // 
            // 
            this.itemContainer21.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem5
            // 
            this.labelItem5.Name = "labelItem5";
            this.labelItem5.Text = "Min Gap [s]";
            // 
            // tb_GapBehind
            // 
            this.tb_GapBehind.GlobalItem = false;
            this.tb_GapBehind.Name = "tb_GapBehind";
            this.tb_GapBehind.Text = "textBoxItem1";
            this.tb_GapBehind.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer26
            // 
            // 
            // 
            // 
            this.itemContainer26.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer26.ItemSpacing = 4;
            this.itemContainer26.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer26.Name = "itemContainer26";
            this.itemContainer26.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer28,
            this.itemContainer29,
            this.itemContainer27});
            // 
            // 
            // 
            this.itemContainer26.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer26.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Stretch;
            // 
            // itemContainer28
            // 
            // 
            // 
            // 
            this.itemContainer28.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer28.Name = "itemContainer28";
            this.itemContainer28.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem7,
            this.tb_TickInterval});
            // 
            // 
            // 
            this.itemContainer28.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem7
            // 
            this.labelItem7.Name = "labelItem7";
            this.labelItem7.Text = "Tick Interval";
            // 
            // tb_TickInterval
            // 
            this.tb_TickInterval.GlobalItem = false;
            this.tb_TickInterval.Name = "tb_TickInterval";
            this.tb_TickInterval.Text = "textBoxItem1";
            this.tb_TickInterval.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer29
            // 
            // 
            // 
            // 
            this.itemContainer29.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer29.Name = "itemContainer29";
            this.itemContainer29.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.swb_Orientation});
            // 
            // 
            // 
            this.itemContainer29.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // swb_Orientation
            // 
            this.swb_Orientation.GlobalItem = false;
            this.swb_Orientation.Name = "swb_Orientation";
            this.swb_Orientation.OffText = "VER";
            this.swb_Orientation.OnText = "HOR";
            this.swb_Orientation.Text = "Orientation";
            this.swb_Orientation.Value = true;
            // 
            // itemContainer27
            // 
            // 
            // 
            // 
            this.itemContainer27.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer27.Name = "itemContainer27";
            this.itemContainer27.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem6,
            this.tb_MapOffset});
            // 
            // 
            // 
            this.itemContainer27.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem6
            // 
            this.labelItem6.Name = "labelItem6";
            this.labelItem6.Text = "Map Offset [s]";
            // 
            // tb_MapOffset
            // 
            this.tb_MapOffset.GlobalItem = false;
            this.tb_MapOffset.Name = "tb_MapOffset";
            this.tb_MapOffset.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer30
            // 
            // 
            // 
            // 
            this.itemContainer30.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer30.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer30.Name = "itemContainer30";
            this.itemContainer30.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer31,
            this.itemContainer9,
            this.chb_ShowTimeBeCatchedByReference,
            this.chb_ShowLineToBeCatchedByReference});
            // 
            // 
            // 
            this.itemContainer30.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer31
            // 
            // 
            // 
            // 
            this.itemContainer31.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer31.Name = "itemContainer31";
            this.itemContainer31.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_ShowPitStopCar});
            // 
            // 
            // 
            this.itemContainer31.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_ShowPitStopCar
            // 
            this.chb_ShowPitStopCar.GlobalItem = false;
            this.chb_ShowPitStopCar.Name = "chb_ShowPitStopCar";
            this.chb_ShowPitStopCar.Text = "Show Pit Stop Car";
            // 
            // itemContainer9
            // 
            // 
            // 
            // 
            this.itemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer9.Name = "itemContainer9";
            this.itemContainer9.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem9,
            this.tb_NumberOfLapsAheadToShow});
            // 
            // 
            // 
            this.itemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem9
            // 
            this.labelItem9.Name = "labelItem9";
            this.labelItem9.Text = "# Laps Ahead To Show";
            // 
            // tb_NumberOfLapsAheadToShow
            // 
            this.tb_NumberOfLapsAheadToShow.GlobalItem = false;
            this.tb_NumberOfLapsAheadToShow.Name = "tb_NumberOfLapsAheadToShow";
            this.tb_NumberOfLapsAheadToShow.Text = "textBoxItem1";
            this.tb_NumberOfLapsAheadToShow.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // GapTrackMapControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.RibbonBar3);
            this.Controls.Add(this.RibbonBar1);
            this.Name = "GapTrackMapControl";
            this.Size = new System.Drawing.Size(1616, 471);
            this.Controls.SetChildIndex(this.RibbonBar1, 0);
            this.Controls.SetChildIndex(this.RibbonBar3, 0);
            this.Controls.SetChildIndex(this.RibbonBar2, 0);
            this.ResumeLayout(false);

        }

        #endregion

        internal DevComponents.DotNetBar.RibbonBar RibbonBar3;
        internal DevComponents.DotNetBar.RibbonBar RibbonBar1;
        public DevComponents.DotNetBar.ItemContainer itemContainer22;
        public DevComponents.DotNetBar.CheckBoxItem chb_VisualWarningEnabled;
        public DevComponents.DotNetBar.ItemContainer itemContainer24;
        public DevComponents.DotNetBar.CheckBoxItem chb_AudibleWarningEnabled;
        public DevComponents.DotNetBar.ItemContainer itemContainer25;
        public DevComponents.DotNetBar.ItemContainer itemContainer10;
        private DevComponents.DotNetBar.LabelItem labelItem2;
        private DevComponents.DotNetBar.TextBoxItem tb_GapThreshold;
        public DevComponents.DotNetBar.ItemContainer itemContainer19;
        private DevComponents.DotNetBar.LabelItem labelItem3;
        private DevComponents.DotNetBar.TextBoxItem tb_ReferenceCar;
        public DevComponents.DotNetBar.ItemContainer itemContainer20;
        private DevComponents.DotNetBar.LabelItem labelItem4;
        private DevComponents.DotNetBar.TextBoxItem tb_GapAhead;
        public DevComponents.DotNetBar.ItemContainer itemContainer21;
        private DevComponents.DotNetBar.LabelItem labelItem5;
        private DevComponents.DotNetBar.TextBoxItem tb_GapBehind;
        public DevComponents.DotNetBar.ItemContainer itemContainer26;
        public DevComponents.DotNetBar.ItemContainer itemContainer27;
        public DevComponents.DotNetBar.ItemContainer itemContainer28;
        private DevComponents.DotNetBar.LabelItem labelItem7;
        private DevComponents.DotNetBar.TextBoxItem tb_TickInterval;
        public DevComponents.DotNetBar.ItemContainer itemContainer29;
        private DevComponents.DotNetBar.SwitchButtonItem swb_Orientation;
        private DevComponents.DotNetBar.LabelItem labelItem6;
        private DevComponents.DotNetBar.TextBoxItem tb_MapOffset;
        private DevComponents.DotNetBar.ItemContainer itemContainer30;
        private DevComponents.DotNetBar.ItemContainer itemContainer31;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowPitStopCar;
        private DevComponents.DotNetBar.ItemContainer itemContainer2;
        private DevComponents.DotNetBar.ItemContainer itemContainer1;
        public DevComponents.DotNetBar.ItemContainer itemContainer4;
        private DevComponents.DotNetBar.LabelItem labelItem8;
        private DevComponents.DotNetBar.TextBoxItem tb_GapGradientThreshold;
        public DevComponents.DotNetBar.ItemContainer itemContainer9;
        private DevComponents.DotNetBar.LabelItem labelItem9;
        private DevComponents.DotNetBar.TextBoxItem tb_NumberOfLapsAheadToShow;
        private DevComponents.DotNetBar.CheckBoxItem chb_BlueWarningBehind;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowTimeBeCatchedByReference;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowLineToBeCatchedByReference;
        private DevComponents.DotNetBar.CheckBoxItem chb_BlueWarningAhead;
        private DevComponents.DotNetBar.CheckBoxItem chb_UseCarColorAlarm;
        private DevComponents.DotNetBar.ButtonItem btn_editTrackZones;
    }
}
