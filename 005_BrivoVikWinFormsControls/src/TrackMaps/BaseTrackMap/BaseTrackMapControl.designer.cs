using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

using DevComponents.DotNetBar;

using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using DevComponents.Editors;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap
{
    public partial class BaseTrackMapControl
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public RibbonBar RibbonBar2;
        public ItemContainer ItemContainer5;
        public ItemContainer ItemContainer6;
        public CheckBoxItem chb_BlackBackground;
        public ItemContainer ItemContainer7;
        public CheckBoxItem chb_Clockwise;
        public CheckBoxItem chb_UseSectorLengthFromActiveTrackMap;
        public ItemContainer ItemContainer12;
        public LabelItem LabelItem1;
        public ItemContainer ItemContainer14;
        public ComboBoxItem cmb_ColourMode;
        public ItemContainer itc_RadarLine;
        public CheckBoxItem chb_RadarLine;
        public ComboItem ComboItem1;
        public ComboItem ComboItem2;
        public ComboItem ComboItem3;
        public ComboItem ComboItem4;
        public ComboItem ComboItem5;
        public ItemContainer itemContainer2;
        public ItemContainer itemContainerSectorLength;
        public ItemContainer itemContainerUseComputerTime;
        public CheckBoxItem chb_UseComputerTime;
        public CheckBoxItem chb_PitListVisible;
        public CheckBoxItem chb_PitCommitVisible;
        ItemContainer itemContainer8;
        public ItemContainer itemContainerCustomGhosts;
        public CheckBoxItem chb_ShowCustomGhosts;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        void InitializeComponent()
        {
            this.RibbonBar2 = new RibbonBar();
            this.ItemContainer5 = new ItemContainer();
            this.ItemContainer6 = new ItemContainer();
            this.chb_BlackBackground = new CheckBoxItem();
            this.ItemContainer7 = new ItemContainer();
            this.chb_Clockwise = new CheckBoxItem();
            this.chb_UseSectorLengthFromActiveTrackMap = new CheckBoxItem();
            this.itemContainerUseComputerTime = new ItemContainer();
            this.chb_UseComputerTime = new CheckBoxItem();
            this.itc_RadarLine = new ItemContainer();
            this.chb_RadarLine = new CheckBoxItem();
            this.itemContainer2 = new ItemContainer();
            this.itemContainerSectorLength = new ItemContainer();
            this.itemContainerCustomGhosts = new ItemContainer();
            this.chb_ShowCustomGhosts = new CheckBoxItem();
            this.chb_PitListVisible = new CheckBoxItem();
            this.chb_PitCommitVisible = new CheckBoxItem();
            this.ItemContainer12 = new ItemContainer();
            this.LabelItem1 = new LabelItem();
            this.ItemContainer14 = new ItemContainer();
            this.cmb_ColourMode = new ComboBoxItem();
            this.ComboItem1 = new ComboItem();
            this.ComboItem2 = new ComboItem();
            this.ComboItem3 = new ComboItem();
            this.ComboItem4 = new ComboItem();
            this.ComboItem5 = new ComboItem();
            this.itemContainer8 = new ItemContainer();
            this.SuspendLayout();
            // 
            // RibbonBar2
            // 
            this.RibbonBar2.AutoOverflowEnabled = true;
            // 
            // 
            // 
            this.RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.RibbonBar2.ContainerControlProcessDialogKey = true;
            this.RibbonBar2.DragDropSupport = true;
            this.RibbonBar2.Items.AddRange(new BaseItem[] {
            this.ItemContainer5,
            this.ItemContainer12});
            this.RibbonBar2.ItemSpacing = 3;
            this.RibbonBar2.Location = new System.Drawing.Point(27, 97);
            this.RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.RibbonBar2.Name = "RibbonBar2";
            this.RibbonBar2.Size = new System.Drawing.Size(924, 98);
            this.RibbonBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.RibbonBar2.TabIndex = 10;
            this.RibbonBar2.Text = "Map Appearance";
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
            // 
            // 
            // 
            this.ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer5.ItemSpacing = 0;
            this.ItemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer5.Name = "ItemContainer5";
            this.ItemContainer5.SubItems.AddRange(new BaseItem[] {
            this.ItemContainer6,
            this.itc_RadarLine,
            this.itemContainer2,
            this.itemContainerSectorLength,
            this.ItemContainer7,
            this.itemContainer8, 
            this.itemContainerCustomGhosts});
            // 
            // 
            // 
            this.ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer5.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // 
            // ItemContainer6
            // 
            // 
            // 
            // 
            this.ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer6.Name = "ItemContainer6";
            this.ItemContainer6.SubItems.AddRange(new BaseItem[] {
            this.chb_BlackBackground});
            // 
            // 
            // 
            this.ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_BlackBackground
            // 
            this.chb_BlackBackground.GlobalItem = false;
            this.chb_BlackBackground.Name = "chb_BlackBackground";
            this.chb_BlackBackground.Text = "Black Background";
            // 
            // ItemContainer7
            // 
            // 
            // 
            // 
            this.ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer7.Name = "ItemContainer7";
            this.ItemContainer7.SubItems.AddRange(new BaseItem[] {
            this.chb_PitListVisible});
            // 
            // 
            // 
            this.ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_Clockwise
            // 
            this.chb_Clockwise.GlobalItem = false;
            this.chb_Clockwise.Name = "chb_Clockwise";
            this.chb_Clockwise.Text = "Clockwise";
            // 
            // chb_UseSectorLengthFromActiveTrackMap
            // 
            this.chb_UseSectorLengthFromActiveTrackMap.GlobalItem = false;
            this.chb_UseSectorLengthFromActiveTrackMap.Name = "chb_UseSectorLengthFromActiveTrackMap";
            this.chb_UseSectorLengthFromActiveTrackMap.Text = "Use Sector Length from trackmap";
            // 
            // itc_RadarLine
            // 
            // 
            // 
            // 
            this.itc_RadarLine.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itc_RadarLine.Name = "itc_RadarLine";
            this.itc_RadarLine.SubItems.AddRange(new BaseItem[] {
            this.chb_RadarLine});
            // 
            // 
            // 
            this.itc_RadarLine.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itc_RadarLine.Visible = false;
            // 
            // chb_RadarLine
            // 
            this.chb_RadarLine.GlobalItem = false;
            this.chb_RadarLine.Name = "chb_RadarLine";
            this.chb_RadarLine.Text = "Radar Line";
            // 
            // itemContainer2
            // 
            // 
            // 
            // 
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.SubItems.AddRange(new BaseItem[] {
            this.chb_Clockwise});
            // 
            // 
            // 
            this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainerSectorLength
            // 
            // 
            // 
            // 
            this.itemContainerSectorLength.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainerSectorLength.Name = "itemContainerSectoLength";
            this.itemContainerSectorLength.SubItems.AddRange(new BaseItem[] {
            this.chb_UseSectorLengthFromActiveTrackMap});
            // 
            // 
            // 
            this.itemContainerSectorLength.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainerUseComputerTime
            // 
            // 
            // 
            // 
            this.itemContainerUseComputerTime.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainerUseComputerTime.Name = "itemContainerUseComputerTime";
            this.itemContainerUseComputerTime.SubItems.AddRange(new BaseItem[] {
            this.chb_UseComputerTime});
            // 
            // 
            // 
            this.itemContainerUseComputerTime.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.itemContainerCustomGhosts.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainerCustomGhosts.Name = "itemContainerCustomGhosts";
            this.itemContainerCustomGhosts.SubItems.AddRange(new BaseItem[] {
                this.chb_ShowCustomGhosts});
            // 
            // 
            // 
            this.itemContainerCustomGhosts.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            this.chb_ShowCustomGhosts.GlobalItem = false;
            this.chb_ShowCustomGhosts.Name = "chb_ShowCustomGhosts";
            this.chb_ShowCustomGhosts.Text = "Custom ghosts";
            

            // 
            // chb_UseComputerTime
            // 
            this.chb_UseComputerTime.GlobalItem = false;
            this.chb_UseComputerTime.Name = "chb_UseComputerTime";
            this.chb_UseComputerTime.Text = "Use Computer Time To Draw Positions";
            // 
            // chb_PitListVisible
            // 
            this.chb_PitListVisible.GlobalItem = false;
            this.chb_PitListVisible.Name = "chb_PitListVisible";
            this.chb_PitListVisible.Text = "Pit List Visible";
            // 
            // chb_PitCommitVisible
            // 
            this.chb_PitCommitVisible.GlobalItem = false;
            this.chb_PitCommitVisible.Name = "chb_PitCommitVisible";
            this.chb_PitCommitVisible.Text = "Pit Commit Visible";
            // 
            // ItemContainer12
            // 
            // 
            // 
            // 
            this.ItemContainer12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer12.ItemSpacing = 0;
            this.ItemContainer12.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.ItemContainer12.Name = "ItemContainer12";
            this.ItemContainer12.SubItems.AddRange(new BaseItem[] {
            this.itemContainerUseComputerTime,
            this.ItemContainer14});
            // 
            // 
            // 
            this.ItemContainer12.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer12.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // 
            // LabelItem1
            // 
            this.LabelItem1.Name = "LabelItem1";
            this.LabelItem1.Stretch = true;
            this.LabelItem1.Text = "Car Colour Mode:";
            this.LabelItem1.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // ItemContainer14
            // 
            // 
            // 
            // 
            this.ItemContainer14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ItemContainer14.Name = "ItemContainer14";
            this.ItemContainer14.SubItems.AddRange(new BaseItem[] {
            this.LabelItem1,
            this.cmb_ColourMode});
            // 
            // 
            // 
            this.ItemContainer14.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // cmb_ColourMode
            // 
            this.cmb_ColourMode.ComboWidth = 120;
            this.cmb_ColourMode.DropDownHeight = 106;
            this.cmb_ColourMode.DropDownWidth = 120;
            this.cmb_ColourMode.GlobalItem = false;
            this.cmb_ColourMode.Items.AddRange(new object[] {
            this.ComboItem1,
            this.ComboItem2,
            this.ComboItem3,
            this.ComboItem4,
            this.ComboItem5});
            this.cmb_ColourMode.Name = "cmb_ColourMode";
            this.cmb_ColourMode.Text = "ComboBoxItem1";
            // 
            // ComboItem1
            // 
            this.ComboItem1.Text = "Category";
            // 
            // ComboItem2
            // 
            this.ComboItem2.Text = "Car";
            // 
            // ComboItem3
            // 
            this.ComboItem3.Text = "Tyre Manufacturer";
            // 
            // ComboItem4
            // 
            this.ComboItem4.Text = "Driver";
            // 
            // ComboItem5
            // 
            this.ComboItem5.Text = "Driver Categorisation";
            // 
            // itemContainer8
            // 
            // 
            // 
            // 
            this.itemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer8.Name = "itemContainer8";
            this.itemContainer8.SubItems.AddRange(new BaseItem[] {
            this.chb_PitCommitVisible});
            // 
            // 
            // 
            this.itemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // BaseTrackMapControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.RibbonBar2);
            this.Name = "BaseTrackMapControl";
            this.Size = new System.Drawing.Size(1074, 636);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
