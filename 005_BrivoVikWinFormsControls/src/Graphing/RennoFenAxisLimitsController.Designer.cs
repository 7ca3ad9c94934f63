namespace BrivoVik.WinFormsControls.Graphing
{
    partial class RennoFenAxisLimitsController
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
            this.RibbonBar3 = new DevComponents.DotNetBar.RibbonBar();
            this.ItemContainer6 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer24 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_AutoXLimits = new DevComponents.DotNetBar.CheckBoxItem();
            this.tb_ManualXMinimum = new DevComponents.DotNetBar.TextBoxItem();
            this.tb_ManualXMaximum = new DevComponents.DotNetBar.TextBoxItem();
            this.ItemContainer19 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_MovingXWindowEnabled = new DevComponents.DotNetBar.CheckBoxItem();
            this.tb_MovingXWindowSize = new DevComponents.DotNetBar.TextBoxItem();
            this.btn_EditAnnotations = new DevComponents.DotNetBar.ButtonItem();
            this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_AutoYLimits = new DevComponents.DotNetBar.CheckBoxItem();
            this.tb_ManualYMinimum = new DevComponents.DotNetBar.TextBoxItem();
            this.tb_ManualYMaximum = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer33 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_SetYAxisMaxAsPercentageOfMinimum = new DevComponents.DotNetBar.CheckBoxItem();
            this.tb_YAxisMaxAsPercentOfMin = new DevComponents.DotNetBar.TextBoxItem();
            this.LabelItem5 = new DevComponents.DotNetBar.LabelItem();
            this.ItemContainer31 = new DevComponents.DotNetBar.ItemContainer();
            this.ItemContainer32 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_SetYAxisMinAsPercentageOfMaximum = new DevComponents.DotNetBar.CheckBoxItem();
            this.tb_YAxisMinAsPercentOfMax = new DevComponents.DotNetBar.TextBoxItem();
            this.LabelItem7 = new DevComponents.DotNetBar.LabelItem();
            this.SuspendLayout();
            // RibbonBar3
            this.RibbonBar3.AutoOverflowEnabled = true;
            this.RibbonBar3.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.RibbonBar3.Location = new System.Drawing.Point(15, 17);
            this.RibbonBar3.Name = "RibbonBar3";
            this.RibbonBar3.Size = new System.Drawing.Size(542, 98);
            this.RibbonBar3.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.RibbonBar3.TabIndex = 14;
            this.RibbonBar3.Text = "Axis Limits";
            this.RibbonBar3.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar3.ContainerControlProcessDialogKey = true;
            this.RibbonBar3.DragDropSupport = true;
            this.RibbonBar3.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer6,
            this.itemContainer1});
            this.RibbonBar3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar3.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // ItemContainer6
            this.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer6.ItemSpacing = 3;
            this.ItemContainer6.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer6.Name = "ItemContainer6";
            this.ItemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer24,
            this.ItemContainer19,
            this.btn_EditAnnotations});
            this.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // ItemContainer24
            this.ItemContainer24.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer24.ItemSpacing = 2;
            this.ItemContainer24.Name = "ItemContainer24";
            this.ItemContainer24.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_AutoXLimits,
            this.tb_ManualXMinimum,
            this.tb_ManualXMaximum});
            this.ItemContainer24.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_AutoXLimits
            this.chb_AutoXLimits.GlobalItem = false;
            this.chb_AutoXLimits.Name = "chb_AutoXLimits";
            this.chb_AutoXLimits.Text = "Auto X Limits";
            // tb_ManualXMinimum
            this.tb_ManualXMinimum.GlobalItem = false;
            this.tb_ManualXMinimum.Name = "tb_ManualXMinimum";
            this.tb_ManualXMinimum.Text = "TextBoxItem5";
            this.tb_ManualXMinimum.TextBoxWidth = 50;
            this.tb_ManualXMinimum.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // tb_ManualXMaximum
            this.tb_ManualXMaximum.GlobalItem = false;
            this.tb_ManualXMaximum.Name = "tb_ManualXMaximum";
            this.tb_ManualXMaximum.Text = "TextBoxItem5";
            this.tb_ManualXMaximum.TextBoxWidth = 50;
            this.tb_ManualXMaximum.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // ItemContainer19
            this.ItemContainer19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer19.ItemSpacing = 2;
            this.ItemContainer19.Name = "ItemContainer19";
            this.ItemContainer19.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_MovingXWindowEnabled,
            this.tb_MovingXWindowSize});
            this.ItemContainer19.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_MovingXWindowEnabled
            this.chb_MovingXWindowEnabled.GlobalItem = false;
            this.chb_MovingXWindowEnabled.Name = "chb_MovingXWindowEnabled";
            this.chb_MovingXWindowEnabled.Text = "Auto Moving X Window";
            // tb_MovingXWindowSize
            this.tb_MovingXWindowSize.GlobalItem = false;
            this.tb_MovingXWindowSize.Name = "tb_MovingXWindowSize";
            this.tb_MovingXWindowSize.Text = "TextBoxItem5";
            this.tb_MovingXWindowSize.TextBoxWidth = 50;
            this.tb_MovingXWindowSize.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // btn_EditAnnotations
            this.btn_EditAnnotations.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.btn_EditAnnotations.GlobalItem = false;
            this.btn_EditAnnotations.Image = global::BrivoVik.WinFormsControls.Properties.Resources.Tag;
            this.btn_EditAnnotations.ImagePosition = DevComponents.DotNetBar.eImagePosition.Left;
            this.btn_EditAnnotations.Name = "btn_EditAnnotations";
            this.btn_EditAnnotations.SubItemsExpandWidth = 14;
            this.btn_EditAnnotations.Text = "Edit Reference Lines";
            this.btn_EditAnnotations.Click += new System.EventHandler(this.btn_EditAnnotations_Click);
            // itemContainer1
            this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer1.Name = "itemContainer1";
            this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer2,
            this.itemContainer3,
            this.ItemContainer31});
            this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // itemContainer2
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.ItemSpacing = 2;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_AutoYLimits,
            this.tb_ManualYMinimum,
            this.tb_ManualYMaximum});
            this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_AutoYLimits
            this.chb_AutoYLimits.GlobalItem = false;
            this.chb_AutoYLimits.Name = "chb_AutoYLimits";
            this.chb_AutoYLimits.Text = "Auto Y Limits";
            // tb_ManualYMinimum
            this.tb_ManualYMinimum.GlobalItem = false;
            this.tb_ManualYMinimum.Name = "tb_ManualYMinimum";
            this.tb_ManualYMinimum.Text = "TextBoxItem5";
            this.tb_ManualYMinimum.TextBoxWidth = 50;
            this.tb_ManualYMinimum.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // tb_ManualYMaximum
            this.tb_ManualYMaximum.GlobalItem = false;
            this.tb_ManualYMaximum.Name = "tb_ManualYMaximum";
            this.tb_ManualYMaximum.Text = "TextBoxItem5";
            this.tb_ManualYMaximum.TextBoxWidth = 50;
            this.tb_ManualYMaximum.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // itemContainer3
            this.itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer3.ItemSpacing = 2;
            this.itemContainer3.Name = "itemContainer3";
            this.itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer33,
            this.tb_YAxisMaxAsPercentOfMin,
            this.LabelItem5});
            this.itemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // ItemContainer33
            this.ItemContainer33.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer33.FixedSize = new System.Drawing.Size(45, 0);
            this.ItemContainer33.Name = "ItemContainer33";
            this.ItemContainer33.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_SetYAxisMaxAsPercentageOfMinimum});
            this.ItemContainer33.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_SetYAxisMaxAsPercentageOfMinimum
            this.chb_SetYAxisMaxAsPercentageOfMinimum.GlobalItem = false;
            this.chb_SetYAxisMaxAsPercentageOfMinimum.Name = "chb_SetYAxisMaxAsPercentageOfMinimum";
            this.chb_SetYAxisMaxAsPercentageOfMinimum.Text = "Max";
            // tb_YAxisMaxAsPercentOfMin
            this.tb_YAxisMaxAsPercentOfMin.GlobalItem = false;
            this.tb_YAxisMaxAsPercentOfMin.Name = "tb_YAxisMaxAsPercentOfMin";
            this.tb_YAxisMaxAsPercentOfMin.Text = "TextBoxItem5";
            this.tb_YAxisMaxAsPercentOfMin.TextBoxWidth = 50;
            this.tb_YAxisMaxAsPercentOfMin.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // LabelItem5
            this.LabelItem5.Name = "LabelItem5";
            this.LabelItem5.Text = "% of Min";
            // ItemContainer31
            this.ItemContainer31.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer31.ItemSpacing = 2;
            this.ItemContainer31.Name = "ItemContainer31";
            this.ItemContainer31.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.ItemContainer32,
            this.tb_YAxisMinAsPercentOfMax,
            this.LabelItem7});
            this.ItemContainer31.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // ItemContainer32
            this.ItemContainer32.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer32.FixedSize = new System.Drawing.Size(45, 0);
            this.ItemContainer32.Name = "ItemContainer32";
            this.ItemContainer32.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_SetYAxisMinAsPercentageOfMaximum});
            this.ItemContainer32.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // chb_SetYAxisMinAsPercentageOfMaximum
            this.chb_SetYAxisMinAsPercentageOfMaximum.GlobalItem = false;
            this.chb_SetYAxisMinAsPercentageOfMaximum.Name = "chb_SetYAxisMinAsPercentageOfMaximum";
            this.chb_SetYAxisMinAsPercentageOfMaximum.Text = "Min";
            // tb_YAxisMinAsPercentOfMax
            this.tb_YAxisMinAsPercentOfMax.GlobalItem = false;
            this.tb_YAxisMinAsPercentOfMax.Name = "tb_YAxisMinAsPercentOfMax";
            this.tb_YAxisMinAsPercentOfMax.Text = "TextBoxItem5";
            this.tb_YAxisMinAsPercentOfMax.TextBoxWidth = 50;
            this.tb_YAxisMinAsPercentOfMax.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // LabelItem7
            this.LabelItem7.Name = "LabelItem7";
            this.LabelItem7.Text = "% of Max";
            // RennoFenAxisLimitsController
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.RibbonBar3);
            this.Name = "RennoFenAxisLimitsController";
            this.Size = new System.Drawing.Size(573, 131);
            this.ResumeLayout(false);

        }

        #endregion

        internal DevComponents.DotNetBar.RibbonBar RibbonBar3;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer6;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer24;
        internal DevComponents.DotNetBar.CheckBoxItem chb_AutoXLimits;
        internal DevComponents.DotNetBar.TextBoxItem tb_ManualXMinimum;
        internal DevComponents.DotNetBar.TextBoxItem tb_ManualXMaximum;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer19;
        internal DevComponents.DotNetBar.CheckBoxItem chb_MovingXWindowEnabled;
        internal DevComponents.DotNetBar.TextBoxItem tb_MovingXWindowSize;
        internal DevComponents.DotNetBar.ButtonItem btn_EditAnnotations;
        internal DevComponents.DotNetBar.ItemContainer itemContainer1;
        internal DevComponents.DotNetBar.ItemContainer itemContainer2;
        internal DevComponents.DotNetBar.CheckBoxItem chb_AutoYLimits;
        internal DevComponents.DotNetBar.TextBoxItem tb_ManualYMinimum;
        internal DevComponents.DotNetBar.TextBoxItem tb_ManualYMaximum;
        internal DevComponents.DotNetBar.ItemContainer itemContainer3;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer33;
        internal DevComponents.DotNetBar.CheckBoxItem chb_SetYAxisMaxAsPercentageOfMinimum;
        internal DevComponents.DotNetBar.TextBoxItem tb_YAxisMaxAsPercentOfMin;
        internal DevComponents.DotNetBar.LabelItem LabelItem5;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer31;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer32;
        internal DevComponents.DotNetBar.CheckBoxItem chb_SetYAxisMinAsPercentageOfMaximum;
        internal DevComponents.DotNetBar.TextBoxItem tb_YAxisMinAsPercentOfMax;
        internal DevComponents.DotNetBar.LabelItem LabelItem7;
    }
}
