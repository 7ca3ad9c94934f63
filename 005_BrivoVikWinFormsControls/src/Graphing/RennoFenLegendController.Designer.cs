using DevComponents.DotNetBar;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.Graphing
{
    partial class RennoFenLegendController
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
            rib_Legend = new RibbonBar();
            ItemContainer16 = new ItemContainer();
            ItemContainer17 = new ItemContainer();
            chb_LegendInsideChartArea = new CheckBoxItem();
            ItemContainer18 = new ItemContainer();
            chb_LegendVisible = new CheckBoxItem();
            ItemContainer192 = new ItemContainer();
            chb_AxisTitlesVisible = new CheckBoxItem();
            ItemContainer20 = new ItemContainer();
            ItemContainer21 = new ItemContainer();
            btn_LegendLeftTop = new ButtonItem();
            btn_LegendLeftMiddle = new ButtonItem();
            btn_LegendLeftBottom = new ButtonItem();
            ItemContainer22 = new ItemContainer();
            ItemContainer25 = new ItemContainer();
            btn_LegendTopLeft = new ButtonItem();
            btn_LegendTopMiddle = new ButtonItem();
            btn_LegendTopRight = new ButtonItem();
            ItemContainer26 = new ItemContainer();
            LabelItem4 = new LabelItem();
            ItemContainer28 = new ItemContainer();
            btn_LegendBottomLeft = new ButtonItem();
            btn_LegendBottomCenter = new ButtonItem();
            btn_LegendBottomRight = new ButtonItem();
            ItemContainer23 = new ItemContainer();
            btn_LegendRightTop = new ButtonItem();
            btn_LegendRightMiddle = new ButtonItem();
            btn_LegendRightBottom = new ButtonItem();
            itemContainer1 = new ItemContainer();
            itemContainer2 = new ItemContainer();
            labelItem1 = new LabelItem();
            tb_Title = new TextBoxItem();
            btn_ResetTitle = new ButtonItem();
            ItemContainer19 = new ItemContainer();
            chb_TitleVisible = new CheckBoxItem();
            SuspendLayout();
            // 
            // rib_Legend
            // 
            rib_Legend.AutoOverflowEnabled = true;
            rib_Legend.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            rib_Legend.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            rib_Legend.ContainerControlProcessDialogKey = true;
            rib_Legend.DragDropSupport = true;
            rib_Legend.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer16, ItemContainer20, itemContainer1 });
            rib_Legend.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            rib_Legend.Location = new System.Drawing.Point(18, 16);
            rib_Legend.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            rib_Legend.Name = "rib_Legend";
            rib_Legend.Size = new System.Drawing.Size(608, 113);
            rib_Legend.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            rib_Legend.TabIndex = 15;
            rib_Legend.Text = "Display Options";
            // 
            // 
            // 
            rib_Legend.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // 
            // 
            rib_Legend.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer16
            // 
            // 
            // 
            // 
            ItemContainer16.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer16.ItemSpacing = -1;
            ItemContainer16.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            ItemContainer16.Name = "ItemContainer16";
            ItemContainer16.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer17, ItemContainer18, ItemContainer192 });
            // 
            // 
            // 
            ItemContainer16.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer17
            // 
            // 
            // 
            // 
            ItemContainer17.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer17.Name = "ItemContainer17";
            ItemContainer17.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_LegendInsideChartArea });
            // 
            // 
            // 
            ItemContainer17.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_LegendInsideChartArea
            // 
            chb_LegendInsideChartArea.GlobalItem = false;
            chb_LegendInsideChartArea.Name = "chb_LegendInsideChartArea";
            chb_LegendInsideChartArea.Text = "Legend Inside Chart Area";
            // 
            // ItemContainer18
            // 
            // 
            // 
            // 
            ItemContainer18.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer18.Name = "ItemContainer18";
            ItemContainer18.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_LegendVisible });
            // 
            // 
            // 
            ItemContainer18.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_LegendVisible
            // 
            chb_LegendVisible.GlobalItem = false;
            chb_LegendVisible.Name = "chb_LegendVisible";
            chb_LegendVisible.Text = "Legend Visible";
            // 
            // ItemContainer192
            // 
            // 
            // 
            // 
            ItemContainer192.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer192.Name = "ItemContainer192";
            ItemContainer192.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_AxisTitlesVisible });
            // 
            // 
            // 
            ItemContainer192.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_AxisTitlesVisible
            // 
            chb_AxisTitlesVisible.GlobalItem = false;
            chb_AxisTitlesVisible.Name = "chb_AxisTitlesVisible";
            chb_AxisTitlesVisible.Text = "Axis Titles Visible";
            // 
            // ItemContainer20
            // 
            // 
            // 
            // 
            ItemContainer20.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer20.ItemSpacing = -1;
            ItemContainer20.Name = "ItemContainer20";
            ItemContainer20.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer21, ItemContainer22, ItemContainer23 });
            // 
            // 
            // 
            ItemContainer20.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer21
            // 
            // 
            // 
            // 
            ItemContainer21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer21.ItemSpacing = 0;
            ItemContainer21.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            ItemContainer21.Name = "ItemContainer21";
            ItemContainer21.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { btn_LegendLeftTop, btn_LegendLeftMiddle, btn_LegendLeftBottom });
            // 
            // 
            // 
            ItemContainer21.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer21.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // 
            // btn_LegendLeftTop
            // 
            btn_LegendLeftTop.AutoCheckOnClick = true;
            btn_LegendLeftTop.GlobalItem = false;
            btn_LegendLeftTop.Image = Properties.Resources.LegendLeft_12;
            btn_LegendLeftTop.ImagePaddingHorizontal = 4;
            btn_LegendLeftTop.ImagePaddingVertical = 4;
            btn_LegendLeftTop.Name = "btn_LegendLeftTop";
            btn_LegendLeftTop.Text = "ButtonItem2";
            // 
            // btn_LegendLeftMiddle
            // 
            btn_LegendLeftMiddle.AutoCheckOnClick = true;
            btn_LegendLeftMiddle.GlobalItem = false;
            btn_LegendLeftMiddle.Image = Properties.Resources.LegendLeft_12;
            btn_LegendLeftMiddle.ImagePaddingHorizontal = 4;
            btn_LegendLeftMiddle.ImagePaddingVertical = 4;
            btn_LegendLeftMiddle.Name = "btn_LegendLeftMiddle";
            btn_LegendLeftMiddle.Text = "ButtonItem2";
            // 
            // btn_LegendLeftBottom
            // 
            btn_LegendLeftBottom.AutoCheckOnClick = true;
            btn_LegendLeftBottom.GlobalItem = false;
            btn_LegendLeftBottom.Image = Properties.Resources.LegendLeft_12;
            btn_LegendLeftBottom.ImagePaddingHorizontal = 4;
            btn_LegendLeftBottom.ImagePaddingVertical = 4;
            btn_LegendLeftBottom.Name = "btn_LegendLeftBottom";
            btn_LegendLeftBottom.Text = "ButtonItem2";
            // 
            // ItemContainer22
            // 
            // 
            // 
            // 
            ItemContainer22.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer22.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            ItemContainer22.Name = "ItemContainer22";
            ItemContainer22.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer25, ItemContainer26, ItemContainer28 });
            // 
            // 
            // 
            ItemContainer22.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer25
            // 
            // 
            // 
            // 
            ItemContainer25.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer25.ItemSpacing = 0;
            ItemContainer25.Name = "ItemContainer25";
            ItemContainer25.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { btn_LegendTopLeft, btn_LegendTopMiddle, btn_LegendTopRight });
            // 
            // 
            // 
            ItemContainer25.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_LegendTopLeft
            // 
            btn_LegendTopLeft.AutoCheckOnClick = true;
            btn_LegendTopLeft.GlobalItem = false;
            btn_LegendTopLeft.Image = Properties.Resources.LegendTop_12;
            btn_LegendTopLeft.ImagePaddingHorizontal = 4;
            btn_LegendTopLeft.ImagePaddingVertical = 4;
            btn_LegendTopLeft.Name = "btn_LegendTopLeft";
            btn_LegendTopLeft.Text = "ButtonItem2";
            // 
            // btn_LegendTopMiddle
            // 
            btn_LegendTopMiddle.AutoCheckOnClick = true;
            btn_LegendTopMiddle.GlobalItem = false;
            btn_LegendTopMiddle.Image = Properties.Resources.LegendTop_12;
            btn_LegendTopMiddle.ImagePaddingHorizontal = 4;
            btn_LegendTopMiddle.ImagePaddingVertical = 4;
            btn_LegendTopMiddle.Name = "btn_LegendTopMiddle";
            btn_LegendTopMiddle.Text = "ButtonItem2";
            // 
            // btn_LegendTopRight
            // 
            btn_LegendTopRight.AutoCheckOnClick = true;
            btn_LegendTopRight.GlobalItem = false;
            btn_LegendTopRight.Image = Properties.Resources.LegendTop_12;
            btn_LegendTopRight.ImagePaddingHorizontal = 4;
            btn_LegendTopRight.ImagePaddingVertical = 4;
            btn_LegendTopRight.Name = "btn_LegendTopRight";
            btn_LegendTopRight.Text = "ButtonItem2";
            // 
            // ItemContainer26
            // 
            // 
            // 
            // 
            ItemContainer26.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer26.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            ItemContainer26.Name = "ItemContainer26";
            ItemContainer26.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { LabelItem4 });
            // 
            // 
            // 
            ItemContainer26.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // LabelItem4
            // 
            LabelItem4.Image = Properties.Resources.GraphIcon_36;
            LabelItem4.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Center;
            LabelItem4.Name = "LabelItem4";
            // 
            // ItemContainer28
            // 
            // 
            // 
            // 
            ItemContainer28.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer28.ItemSpacing = 0;
            ItemContainer28.Name = "ItemContainer28";
            ItemContainer28.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { btn_LegendBottomLeft, btn_LegendBottomCenter, btn_LegendBottomRight });
            // 
            // 
            // 
            ItemContainer28.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_LegendBottomLeft
            // 
            btn_LegendBottomLeft.AutoCheckOnClick = true;
            btn_LegendBottomLeft.GlobalItem = false;
            btn_LegendBottomLeft.Image = Properties.Resources.LegendBottom_12;
            btn_LegendBottomLeft.ImagePaddingHorizontal = 4;
            btn_LegendBottomLeft.ImagePaddingVertical = 4;
            btn_LegendBottomLeft.Name = "btn_LegendBottomLeft";
            btn_LegendBottomLeft.Text = "ButtonItem2";
            // 
            // btn_LegendBottomCenter
            // 
            btn_LegendBottomCenter.AutoCheckOnClick = true;
            btn_LegendBottomCenter.GlobalItem = false;
            btn_LegendBottomCenter.Image = Properties.Resources.LegendBottom_12;
            btn_LegendBottomCenter.ImagePaddingHorizontal = 4;
            btn_LegendBottomCenter.ImagePaddingVertical = 4;
            btn_LegendBottomCenter.Name = "btn_LegendBottomCenter";
            btn_LegendBottomCenter.Text = "ButtonItem2";
            // 
            // btn_LegendBottomRight
            // 
            btn_LegendBottomRight.AutoCheckOnClick = true;
            btn_LegendBottomRight.GlobalItem = false;
            btn_LegendBottomRight.Image = Properties.Resources.LegendBottom_12;
            btn_LegendBottomRight.ImagePaddingHorizontal = 4;
            btn_LegendBottomRight.ImagePaddingVertical = 4;
            btn_LegendBottomRight.Name = "btn_LegendBottomRight";
            btn_LegendBottomRight.Text = "ButtonItem2";
            // 
            // ItemContainer23
            // 
            // 
            // 
            // 
            ItemContainer23.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer23.ItemSpacing = 0;
            ItemContainer23.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            ItemContainer23.Name = "ItemContainer23";
            ItemContainer23.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { btn_LegendRightTop, btn_LegendRightMiddle, btn_LegendRightBottom });
            // 
            // 
            // 
            ItemContainer23.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer23.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
            // 
            // btn_LegendRightTop
            // 
            btn_LegendRightTop.AutoCheckOnClick = true;
            btn_LegendRightTop.GlobalItem = false;
            btn_LegendRightTop.Image = Properties.Resources.LegendRight_12;
            btn_LegendRightTop.ImagePaddingHorizontal = 4;
            btn_LegendRightTop.ImagePaddingVertical = 4;
            btn_LegendRightTop.Name = "btn_LegendRightTop";
            btn_LegendRightTop.Text = "ButtonItem2";
            // 
            // btn_LegendRightMiddle
            // 
            btn_LegendRightMiddle.AutoCheckOnClick = true;
            btn_LegendRightMiddle.GlobalItem = false;
            btn_LegendRightMiddle.Image = Properties.Resources.LegendRight_12;
            btn_LegendRightMiddle.ImagePaddingHorizontal = 4;
            btn_LegendRightMiddle.ImagePaddingVertical = 4;
            btn_LegendRightMiddle.Name = "btn_LegendRightMiddle";
            btn_LegendRightMiddle.Text = "ButtonItem2";
            // 
            // btn_LegendRightBottom
            // 
            btn_LegendRightBottom.AutoCheckOnClick = true;
            btn_LegendRightBottom.GlobalItem = false;
            btn_LegendRightBottom.Image = Properties.Resources.LegendRight_12;
            btn_LegendRightBottom.ImagePaddingHorizontal = 4;
            btn_LegendRightBottom.ImagePaddingVertical = 4;
            btn_LegendRightBottom.Name = "btn_LegendRightBottom";
            btn_LegendRightBottom.Text = "ButtonItem2";
            // 
            // itemContainer1
            // 
            // 
            // 
            // 
            itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer1.ItemSpacing = -1;
            itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            itemContainer1.Name = "itemContainer1";
            itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { itemContainer2, ItemContainer19 });
            // 
            // 
            // 
            itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer2
            // 
            // 
            // 
            // 
            itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemContainer2.Name = "itemContainer2";
            itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { labelItem1, tb_Title, btn_ResetTitle });
            // 
            // 
            // 
            itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem1
            // 
            labelItem1.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Center;
            labelItem1.Name = "labelItem1";
            labelItem1.Text = "Title:";
            // 
            // tb_Title
            // 
            tb_Title.GlobalItem = false;
            tb_Title.Name = "tb_Title";
            tb_Title.Text = "TextBoxItem5";
            tb_Title.TextBoxWidth = 200;
            tb_Title.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // btn_ResetTitle
            // 
            btn_ResetTitle.GlobalItem = false;
            btn_ResetTitle.ImagePaddingHorizontal = 4;
            btn_ResetTitle.ImagePaddingVertical = 4;
            btn_ResetTitle.Name = "btn_ResetTitle";
            btn_ResetTitle.Text = "Reset";
            btn_ResetTitle.Click += btn_ResetTitle_Click;
            // 
            // ItemContainer19
            // 
            // 
            // 
            // 
            ItemContainer19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer19.Name = "ItemContainer19";
            ItemContainer19.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { chb_TitleVisible });
            // 
            // 
            // 
            ItemContainer19.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_TitleVisible
            // 
            chb_TitleVisible.GlobalItem = false;
            chb_TitleVisible.Name = "chb_TitleVisible";
            chb_TitleVisible.Text = "Title Visible";
            // 
            // RennoFenLegendController
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            Controls.Add(rib_Legend);
            Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            Name = "RennoFenLegendController";
            Size = new System.Drawing.Size(680, 142);
            ResumeLayout(false);

        }

        #endregion
        internal DevComponents.DotNetBar.RibbonBar rib_Legend;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer16;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer17;
        internal DevComponents.DotNetBar.CheckBoxItem chb_LegendInsideChartArea;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer18;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer192;
        internal DevComponents.DotNetBar.CheckBoxItem chb_LegendVisible;
        internal DevComponents.DotNetBar.CheckBoxItem chb_AxisTitlesVisible;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer20;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer21;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendLeftTop;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendLeftMiddle;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendLeftBottom;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer22;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer25;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendTopLeft;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendTopMiddle;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendTopRight;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer26;
        internal DevComponents.DotNetBar.LabelItem LabelItem4;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer28;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendBottomLeft;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendBottomCenter;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendBottomRight;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer23;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendRightTop;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendRightMiddle;
        internal DevComponents.DotNetBar.ButtonItem btn_LegendRightBottom;
        internal DevComponents.DotNetBar.ItemContainer itemContainer1;
        internal DevComponents.DotNetBar.ItemContainer itemContainer2;
        internal DevComponents.DotNetBar.LabelItem labelItem1;
        internal DevComponents.DotNetBar.TextBoxItem tb_Title;
        internal DevComponents.DotNetBar.ButtonItem btn_ResetTitle;
        internal DevComponents.DotNetBar.ItemContainer ItemContainer19;
        internal DevComponents.DotNetBar.CheckBoxItem chb_TitleVisible;
    }
}
