namespace BrivoVik.WinFormsControls.Scoreboards.UserInterfaces
{
    partial class ChampionshipPointsScoreboardUserInterface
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
            this.RibbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            this.btn_StartingPoints = new DevComponents.DotNetBar.ButtonItem();
            this.labelItem2 = new DevComponents.DotNetBar.LabelItem();
            this.labelItem3 = new DevComponents.DotNetBar.LabelItem();
            this.tb_AllowedClass = new DevComponents.DotNetBar.TextBoxItem();
            this.labelItem4 = new DevComponents.DotNetBar.LabelItem();
            this.tb_ExcludedCars = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            this.btn_ManufacturerStartingPoints = new DevComponents.DotNetBar.ButtonItem();
            this.btn_RefreshPoints = new DevComponents.DotNetBar.ButtonItem();
            this.cb_Points = new DevComponents.DotNetBar.CheckBoxItem();
            this.cb_PointsAsInteger = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.cmb_ChampionshipMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.SuspendLayout();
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
            this.btn_StartingPoints,
            this.btn_ManufacturerStartingPoints,
            this.btn_RefreshPoints,
            this.itemContainer1});
            this.RibbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.RibbonBar1.Location = new System.Drawing.Point(143, 96);
            this.RibbonBar1.Name = "RibbonBar1";
            this.RibbonBar1.Size = new System.Drawing.Size(130, 98);
            this.RibbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.RibbonBar1.TabIndex = 12;
            this.RibbonBar1.Text = "Settings";
            // 
            // 
            // 
            this.RibbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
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
            this.itemContainer2,
            this.cb_Points,
            this.cb_PointsAsInteger,
            this.itemContainer3,
            this.itemContainer4});
            // 
            // btn_StartingPoints
            // 
            this.btn_StartingPoints.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Configuration_48;
            this.btn_StartingPoints.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_StartingPoints.Name = "btn_StartingPoints";
            this.btn_StartingPoints.SubItemsExpandWidth = 14;
            this.btn_StartingPoints.Text = "Starting\r\nPoints";
            this.btn_StartingPoints.Click += new System.EventHandler(this.btn_StartingPoints_Click);
            // 
            // btn_ManufacturerStartingPoints
            // 
            this.btn_ManufacturerStartingPoints.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Configuration_48;
            this.btn_ManufacturerStartingPoints.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_ManufacturerStartingPoints.Name = "btn_ManufacturerStartingPoints";
            this.btn_ManufacturerStartingPoints.SubItemsExpandWidth = 14;
            this.btn_ManufacturerStartingPoints.Text = "Manufacturers\r\nStarting\r\nPoints";
            this.btn_ManufacturerStartingPoints.Click += new System.EventHandler(this.btn_editPoints_Click);
            // 
            // btn_RefreshPoints
            // 
            this.btn_RefreshPoints.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Flag_48;
            this.btn_RefreshPoints.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_RefreshPoints.Name = "btn_RefreshPoints";
            this.btn_RefreshPoints.SubItemsExpandWidth = 14;
            this.btn_RefreshPoints.Text = "Refresh Points";
            this.btn_RefreshPoints.Click += new System.EventHandler(this.btn_RefreshPoints_Click);
            // 
            // cb_Points
            // 
            this.cb_Points.Name = "cb_Points";
            this.cb_Points.Text = "Use PIC to calculate the points";
            // 
            // cb_PointsAsInteger
            // 
            this.cb_PointsAsInteger.Name = "cb_PointsAsInteger";
            this.cb_PointsAsInteger.Text = "Points As Integer";
            // 
            // labelItem2
            // 
            this.labelItem2.Name = "labelItem2";
            this.labelItem2.Text = "Mode:";
            this.labelItem2.Width = 65;
            // 
            // cmb_ChampionshipMode
            // 
            this.cmb_ChampionshipMode.ComboWidth = 140;
            this.cmb_ChampionshipMode.DropDownHeight = 106;
            this.cmb_ChampionshipMode.GlobalItem = false;
            this.cmb_ChampionshipMode.Name = "cmb_ChampionshipMode";
            this.cmb_ChampionshipMode.Text = "comboBoxItem1";
            // 
            // itemContainer2
            // 
            // 
            // 
            // 
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem2,
            this.cmb_ChampionshipMode});
            // 
            // itemContainer3
            // 
            // 
            // 
            // 
            this.itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer3.Name = "itemContainer3";
            this.itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem3,
            this.tb_AllowedClass});
            // 
            // itemContainer4
            // 
            // 
            // 
            // 
            this.itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer4.Name = "itemContainer4";
            this.itemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem4,
            this.tb_ExcludedCars});
            this.itemContainer4.Visible = false;
            // 
            // labelItem3
            // 
            this.labelItem3.Name = "labelItem3";
            this.labelItem3.Text = "Allowed Class:";
            this.labelItem3.Width = 100;
            // 
            // labelItem4
            // 
            this.labelItem4.Name = "labelItem4";
            this.labelItem4.Text = "Excluded Cars:";
            this.labelItem4.Width = 100;
            // 
            // tb_ExcludedCars
            // 
            this.tb_ExcludedCars.GlobalItem = false;
            this.tb_ExcludedCars.Name = "tb_ExcludedCars";
            this.tb_ExcludedCars.Text = "textBoxItem2";
            this.tb_ExcludedCars.TextBoxWidth = 100;
            this.tb_ExcludedCars.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // tb_AllowedClass
            // 
            this.tb_AllowedClass.GlobalItem = false;
            this.tb_AllowedClass.Name = "tb_AllowedClass";
            this.tb_AllowedClass.Text = "textBoxItem1";
            this.tb_AllowedClass.TextBoxWidth = 100;
            this.tb_AllowedClass.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // ChampionshipPointsScoreboardUserInterface
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.RibbonBar1);
            this.Name = "ChampionshipPointsScoreboardUserInterface";
            this.Size = new System.Drawing.Size(756, 529);
            this.ResumeLayout(false);

        }

        #endregion

        internal DevComponents.DotNetBar.RibbonBar RibbonBar1;
        private DevComponents.DotNetBar.LabelItem labelItem2;
        private DevComponents.DotNetBar.LabelItem labelItem3;
        private DevComponents.DotNetBar.TextBoxItem tb_AllowedClass;
        private DevComponents.DotNetBar.LabelItem labelItem4;
        private DevComponents.DotNetBar.TextBoxItem tb_ExcludedCars;
        private DevComponents.DotNetBar.ItemContainer itemContainer4;
        private DevComponents.DotNetBar.ButtonItem btn_StartingPoints;
        private DevComponents.DotNetBar.ButtonItem btn_ManufacturerStartingPoints;
        private DevComponents.DotNetBar.ButtonItem btn_ManufacturerAlias;
        private DevComponents.DotNetBar.ButtonItem btn_RefreshPoints;
        private DevComponents.DotNetBar.CheckBoxItem cb_Points;
        private DevComponents.DotNetBar.CheckBoxItem cb_PointsAsInteger;
        private DevComponents.DotNetBar.ItemContainer itemContainer1;
        private DevComponents.DotNetBar.ItemContainer itemContainer2;
        private DevComponents.DotNetBar.ItemContainer itemContainer3;
        private DevComponents.DotNetBar.ComboBoxItem cmb_ChampionshipMode;
    }
}
