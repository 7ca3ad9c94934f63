namespace BrivoVik.WinFormsControls.Graphing
{
    partial class GapGraphUserControl
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(GapGraphUserControl));
            this.ribbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            this.btn_CopyToClipboard = new DevComponents.DotNetBar.ButtonItem();
            this.btn_ExportCsv = new DevComponents.DotNetBar.ButtonItem();
            this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem1 = new DevComponents.DotNetBar.LabelItem();
            this.tb_ReferenceCar = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_ShowProjectedRaceSeries = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_ShowTrackStatus = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_ShowMarkers = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer5 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_BlackBackground = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer22 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem3 = new DevComponents.DotNetBar.LabelItem();
            this.tb_LapsToShow = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer6 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem4 = new DevComponents.DotNetBar.LabelItem();
            this.cb_GraphMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.itemContainer7 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer8 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem5 = new DevComponents.DotNetBar.LabelItem();
            this.tb_FuelGhosts = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer9 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem6 = new DevComponents.DotNetBar.LabelItem();
            this.tb_FuelAndtyresGhosts = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer15 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem9 = new DevComponents.DotNetBar.LabelItem();
            this.tb_CustomGhosts = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer10 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem7 = new DevComponents.DotNetBar.LabelItem();
            this.cb_axisMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.btn_editReferenceLapTimes = new DevComponents.DotNetBar.ButtonItem();
            this.itemContainer11 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer12 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem8 = new DevComponents.DotNetBar.LabelItem();
            this.tb_LapsDownToShow = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer13 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_resetUnderYellow = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_UseSectors = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_ReverseYAxis = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer111 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_HideInOutLaps = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_HideYellowLaps = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_SingleClassMode = new DevComponents.DotNetBar.CheckBoxItem();
            this.SuspendLayout();
            // 
            // ribbonBar1
            // 
            this.ribbonBar1.AutoOverflowEnabled = true;
            this.ribbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.ContainerControlProcessDialogKey = true;
            this.ribbonBar1.DragDropSupport = true;
            this.ribbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_CopyToClipboard,
            this.btn_ExportCsv,
            this.itemContainer1,
            this.itemContainer5,
            this.itemContainer7,
            this.btn_editReferenceLapTimes,
            this.itemContainer11,
            this.itemContainer111});
            this.ribbonBar1.ItemSpacing = 3;
            this.ribbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.ribbonBar1.Location = new System.Drawing.Point(22, 66);
            this.ribbonBar1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.ribbonBar1.Name = "ribbonBar1";
            this.ribbonBar1.Size = new System.Drawing.Size(1187, 99);
            this.ribbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.ribbonBar1.TabIndex = 0;
            this.ribbonBar1.Text = "Gap Graph Options";
            this.ribbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_CopyToClipboard
            // 
            this.btn_CopyToClipboard.GlobalItem = false;
            this.btn_CopyToClipboard.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Camera_48;
            this.btn_CopyToClipboard.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_CopyToClipboard.Name = "btn_CopyToClipboard";
            this.btn_CopyToClipboard.SubItemsExpandWidth = 14;
            this.btn_CopyToClipboard.Text = "Copy to Clipboard";
            this.btn_CopyToClipboard.Click += new System.EventHandler(this.btn_CopyToClipboard_Click);
            // 
            // btn_ExportCsv
            // 
            this.btn_ExportCsv.Image = global::BrivoVik.WinFormsControls.Properties.Resources.CSVFileIcon_48;
            this.btn_ExportCsv.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_ExportCsv.Name = "btn_ExportCsv";
            this.btn_ExportCsv.SubItemsExpandWidth = 14;
            this.btn_ExportCsv.Text = "Export\r\nCSV";
            this.btn_ExportCsv.Click += new System.EventHandler(this.btn_ExportCsv_Click);
            // 
            // itemContainer1
            // 
            this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer1.Name = "itemContainer1";
            this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer2,
            this.itemContainer3});
            this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer2
            // 
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem1,
            this.tb_ReferenceCar});
            this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem1
            // 
            this.labelItem1.Name = "labelItem1";
            this.labelItem1.Text = "Reference Car:";
            // 
            // tb_ReferenceCar
            // 
            this.tb_ReferenceCar.GlobalItem = false;
            this.tb_ReferenceCar.Name = "tb_ReferenceCar";
            this.tb_ReferenceCar.Text = "textBoxItem1";
            this.tb_ReferenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer3
            // 
            this.itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer3.Name = "itemContainer3";
            this.itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_ShowProjectedRaceSeries,
            this.chb_ShowTrackStatus,
            this.chb_ShowMarkers});
            this.itemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_ShowProjectedRaceSeries
            // 
            this.chb_ShowProjectedRaceSeries.GlobalItem = false;
            this.chb_ShowProjectedRaceSeries.Name = "chb_ShowProjectedRaceSeries";
            this.chb_ShowProjectedRaceSeries.Text = "Show Projected Race Series";
            // 
            // chb_ShowTrackStatus
            // 
            this.chb_ShowTrackStatus.GlobalItem = false;
            this.chb_ShowTrackStatus.Name = "chb_ShowTrackStatus";
            this.chb_ShowTrackStatus.Text = "Show Track Status";
            // 
            // chb_ShowMarkers
            // 
            this.chb_ShowMarkers.Checked = true;
            this.chb_ShowMarkers.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chb_ShowMarkers.GlobalItem = false;
            this.chb_ShowMarkers.Name = "chb_ShowMarkers";
            this.chb_ShowMarkers.Text = "Show Markers";
            // 
            // itemContainer5
            // 
            this.itemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer5.Name = "itemContainer5";
            this.itemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_BlackBackground,
            this.itemContainer22,
            this.itemContainer6});
            this.itemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_BlackBackground
            // 
            this.chb_BlackBackground.GlobalItem = false;
            this.chb_BlackBackground.Name = "chb_BlackBackground";
            this.chb_BlackBackground.Text = "Black Background";
            // 
            // itemContainer22
            // 
            this.itemContainer22.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer22.Name = "itemContainer22";
            this.itemContainer22.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem3,
            this.tb_LapsToShow});
            this.itemContainer22.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem3
            // 
            this.labelItem3.Name = "labelItem3";
            this.labelItem3.Text = "Proj Laps:";
            this.labelItem3.Width = 70;
            // 
            // tb_LapsToShow
            // 
            this.tb_LapsToShow.GlobalItem = false;
            this.tb_LapsToShow.Name = "tb_LapsToShow";
            this.tb_LapsToShow.Text = "textBoxItem1";
            this.tb_LapsToShow.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer6
            // 
            this.itemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer6.Name = "itemContainer6";
            this.itemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem4,
            this.cb_GraphMode});
            this.itemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem4
            // 
            this.labelItem4.Name = "labelItem4";
            this.labelItem4.Text = "Graph Mode";
            this.labelItem4.Width = 70;
            // 
            // cb_GraphMode
            // 
            this.cb_GraphMode.ComboWidth = 100;
            this.cb_GraphMode.DropDownHeight = 106;
            this.cb_GraphMode.GlobalItem = false;
            this.cb_GraphMode.ItemHeight = 18;
            this.cb_GraphMode.Name = "cb_GraphMode";
            this.cb_GraphMode.Text = "comboBoxItem1";
            // 
            // itemContainer7
            // 
            this.itemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer7.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer7.Name = "itemContainer7";
            this.itemContainer7.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer8,
            this.itemContainer9,
            this.itemContainer15,
            this.itemContainer10});
            this.itemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer8
            // 
            this.itemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer8.Name = "itemContainer8";
            this.itemContainer8.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem5,
            this.tb_FuelGhosts});
            this.itemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem5
            // 
            this.labelItem5.Name = "labelItem5";
            this.labelItem5.Text = "Fuel Ghosts:";
            this.labelItem5.Width = 120;
            // 
            // tb_FuelGhosts
            // 
            this.tb_FuelGhosts.GlobalItem = false;
            this.tb_FuelGhosts.Name = "tb_FuelGhosts";
            this.tb_FuelGhosts.Text = "textBoxItem1";
            this.tb_FuelGhosts.TextBoxWidth = 120;
            this.tb_FuelGhosts.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer9
            // 
            this.itemContainer9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer9.Name = "itemContainer9";
            this.itemContainer9.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem6,
            this.tb_FuelAndtyresGhosts});
            this.itemContainer9.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem6
            // 
            this.labelItem6.Name = "labelItem6";
            this.labelItem6.Text = "Fuel and Tyres Ghosts:";
            this.labelItem6.Width = 120;
            // 
            // tb_FuelAndtyresGhosts
            // 
            this.tb_FuelAndtyresGhosts.GlobalItem = false;
            this.tb_FuelAndtyresGhosts.Name = "tb_FuelAndtyresGhosts";
            this.tb_FuelAndtyresGhosts.Text = "textBoxItem1";
            this.tb_FuelAndtyresGhosts.TextBoxWidth = 120;
            this.tb_FuelAndtyresGhosts.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer15
            // 
            this.itemContainer15.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer15.Name = "itemContainer15";
            this.itemContainer15.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem9,
            this.tb_CustomGhosts});
            this.itemContainer15.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem9
            // 
            this.labelItem9.Name = "labelItem9";
            this.labelItem9.Text = "Custom Ghosts:";
            this.labelItem9.Width = 120;
            // 
            // tb_CustomGhosts
            // 
            this.tb_CustomGhosts.GlobalItem = false;
            this.tb_CustomGhosts.Name = "tb_CustomGhosts";
            this.tb_CustomGhosts.Text = "textBoxItem1";
            this.tb_CustomGhosts.TextBoxWidth = 120;
            this.tb_CustomGhosts.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer10
            // 
            this.itemContainer10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer10.Name = "itemContainer10";
            this.itemContainer10.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem7,
            this.cb_axisMode});
            this.itemContainer10.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem7
            // 
            this.labelItem7.Name = "labelItem7";
            this.labelItem7.Text = "XAxis Mode";
            this.labelItem7.Width = 120;
            // 
            // cb_axisMode
            // 
            this.cb_axisMode.ComboWidth = 120;
            this.cb_axisMode.DropDownHeight = 106;
            this.cb_axisMode.GlobalItem = false;
            this.cb_axisMode.ItemHeight = 18;
            this.cb_axisMode.Name = "cb_axisMode";
            this.cb_axisMode.Text = "comboBoxItem1";
            // 
            // btn_editReferenceLapTimes
            // 
            this.btn_editReferenceLapTimes.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.btn_editReferenceLapTimes.Image = ((System.Drawing.Image)(resources.GetObject("btn_editReferenceLapTimes.Image")));
            this.btn_editReferenceLapTimes.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_editReferenceLapTimes.Name = "btn_editReferenceLapTimes";
            this.btn_editReferenceLapTimes.SubItemsExpandWidth = 14;
            this.btn_editReferenceLapTimes.Text = "Edit Reference Times";
            this.btn_editReferenceLapTimes.Click += new System.EventHandler(this.HandleEditReferenceTimes);
            // 
            // itemContainer11
            // 
            this.itemContainer11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer11.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer11.Name = "itemContainer11";
            this.itemContainer11.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer12,
            this.chb_SingleClassMode,
            this.itemContainer13,
            this.chb_UseSectors});
            this.itemContainer11.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer12
            // 
            this.itemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer12.Name = "itemContainer12";
            this.itemContainer12.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem8,
            this.tb_LapsDownToShow});
            this.itemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem8
            // 
            this.labelItem8.Name = "labelItem8";
            this.labelItem8.Text = "Laps down to show:";
            this.labelItem8.Width = 120;
            // 
            // tb_LapsDownToShow
            // 
            this.tb_LapsDownToShow.GlobalItem = false;
            this.tb_LapsDownToShow.Name = "tb_LapsDownToShow";
            this.tb_LapsDownToShow.Text = "textBoxItem1";
            this.tb_LapsDownToShow.TextBoxWidth = 40;
            this.tb_LapsDownToShow.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // itemContainer13
            // 
            this.itemContainer13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer13.Name = "itemContainer13";
            this.itemContainer13.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_resetUnderYellow});
            this.itemContainer13.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_resetUnderYellow
            // 
            this.chb_resetUnderYellow.GlobalItem = false;
            this.chb_resetUnderYellow.Name = "chb_resetUnderYellow";
            this.chb_resetUnderYellow.Text = "Reset under yellow";
            // 
            // chb_UseSectors
            // 
            this.chb_UseSectors.GlobalItem = false;
            this.chb_UseSectors.Name = "chb_UseSectors";
            this.chb_UseSectors.Text = "Use sectors time";
            // 
            // chb_ReverseYAxis
            // 
            this.chb_ReverseYAxis.GlobalItem = false;
            this.chb_ReverseYAxis.Name = "chb_ReverseYAxis";
            this.chb_ReverseYAxis.Text = "Reverse Y Axis";
            // 
            // itemContainer111
            // 
            this.itemContainer111.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer111.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer111.Name = "itemContainer111";
            this.itemContainer111.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_HideInOutLaps,
            this.chb_HideYellowLaps,
            this.chb_ReverseYAxis});
            this.itemContainer111.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_HideInOutLaps
            // 
            this.chb_HideInOutLaps.GlobalItem = false;
            this.chb_HideInOutLaps.Name = "chb_HideInOutLaps";
            this.chb_HideInOutLaps.Text = "Hide In/Out Laps";
            // 
            // chb_HideYellowLaps
            // 
            this.chb_HideYellowLaps.GlobalItem = false;
            this.chb_HideYellowLaps.Name = "chb_HideYellowLaps";
            this.chb_HideYellowLaps.Text = "Hide Yellow Laps";
            // 
            // chb_SingleClassMode
            // 
            this.chb_SingleClassMode.GlobalItem = false;
            this.chb_SingleClassMode.Name = "chb_SingleClassMode";
            this.chb_SingleClassMode.Text = "Single-class mode";
            // 
            // GapGraphUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.ribbonBar1);
            this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.Name = "GapGraphUserControl";
            this.Size = new System.Drawing.Size(1247, 510);
            this.ResumeLayout(false);
        }

        #endregion

        private DevComponents.DotNetBar.RibbonBar ribbonBar1;
        private DevComponents.DotNetBar.ItemContainer itemContainer1;
        private DevComponents.DotNetBar.ItemContainer itemContainer2;
        private DevComponents.DotNetBar.ItemContainer itemContainer22;
        private DevComponents.DotNetBar.LabelItem labelItem1;
        private DevComponents.DotNetBar.TextBoxItem tb_ReferenceCar;
        private DevComponents.DotNetBar.ItemContainer itemContainer3;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowProjectedRaceSeries;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowTrackStatus;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowMarkers;
        private DevComponents.DotNetBar.CheckBoxItem chb_UseSectors;
        private DevComponents.DotNetBar.CheckBoxItem chb_ReverseYAxis;
        private DevComponents.DotNetBar.CheckBoxItem chb_HideInOutLaps;
        private DevComponents.DotNetBar.CheckBoxItem chb_HideYellowLaps;
        private DevComponents.DotNetBar.ItemContainer itemContainer5;
        private DevComponents.DotNetBar.CheckBoxItem chb_BlackBackground;
        private DevComponents.DotNetBar.LabelItem labelItem3;
        private DevComponents.DotNetBar.TextBoxItem tb_LapsToShow;
        private DevComponents.DotNetBar.ItemContainer itemContainer6;
        private DevComponents.DotNetBar.LabelItem labelItem4;
        private DevComponents.DotNetBar.ComboBoxItem cb_GraphMode;
        private DevComponents.DotNetBar.ItemContainer itemContainer7;
        private DevComponents.DotNetBar.ItemContainer itemContainer8;
        private DevComponents.DotNetBar.LabelItem labelItem5;
        private DevComponents.DotNetBar.TextBoxItem tb_FuelGhosts;
        private DevComponents.DotNetBar.ItemContainer itemContainer9;
        private DevComponents.DotNetBar.LabelItem labelItem6;
        private DevComponents.DotNetBar.TextBoxItem tb_FuelAndtyresGhosts;
        private DevComponents.DotNetBar.ItemContainer itemContainer15;
        private DevComponents.DotNetBar.LabelItem labelItem9;
        private DevComponents.DotNetBar.TextBoxItem tb_CustomGhosts;
        private DevComponents.DotNetBar.ButtonItem btn_editReferenceLapTimes;
        private DevComponents.DotNetBar.ItemContainer itemContainer11;
        private DevComponents.DotNetBar.ItemContainer itemContainer111;
        private DevComponents.DotNetBar.ItemContainer itemContainer12;
        private DevComponents.DotNetBar.LabelItem labelItem8;
        private DevComponents.DotNetBar.TextBoxItem tb_LapsDownToShow;
        private DevComponents.DotNetBar.ItemContainer itemContainer13;
        private DevComponents.DotNetBar.CheckBoxItem chb_resetUnderYellow;
        private DevComponents.DotNetBar.ItemContainer itemContainer10;
        private DevComponents.DotNetBar.LabelItem labelItem7;
        private DevComponents.DotNetBar.ComboBoxItem cb_axisMode;
        private DevComponents.DotNetBar.ButtonItem btn_CopyToClipboard;
        private DevComponents.DotNetBar.ButtonItem btn_ExportCsv;
        private DevComponents.DotNetBar.CheckBoxItem chb_SingleClassMode;
    }
}
