namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch
{
    partial class AdvancedCarStopwatchWorksheetControl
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
            components = new System.ComponentModel.Container();
            RibbonBar2 = new DevComponents.DotNetBar.RibbonBar();
            ItemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            ItemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            LabelItem1 = new DevComponents.DotNetBar.LabelItem();
            tb_CarNumber = new DevComponents.DotNetBar.TextBoxItem();
            cb_HideSectors = new DevComponents.DotNetBar.CheckBoxItem();
            cb_ShowPitEntryStatus = new DevComponents.DotNetBar.CheckBoxItem();
            cb_ShowPitExitStatus = new DevComponents.DotNetBar.CheckBoxItem();
            btn_EditLoopTimes = new DevComponents.DotNetBar.ButtonItem();
            LayoutGroup1 = new DevComponents.DotNetBar.Layout.LayoutGroup();
            LayoutSpacerItem1 = new DevComponents.DotNetBar.Layout.LayoutSpacerItem();
            lbl_SectorLocation = new BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components);
            TableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            lbl_CarNumber = new BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText(components, false);
            TableLayoutPanel1.SuspendLayout();
            SuspendLayout();
            // 
            // RibbonBar2
            // 
            RibbonBar2.AutoOverflowEnabled = true;
            RibbonBar2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            RibbonBar2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            RibbonBar2.ContainerControlProcessDialogKey = true;
            RibbonBar2.DragDropSupport = true;
            RibbonBar2.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer1, btn_EditLoopTimes });
            RibbonBar2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            RibbonBar2.Location = new System.Drawing.Point(156, 264);
            RibbonBar2.Name = "RibbonBar2";
            RibbonBar2.Size = new System.Drawing.Size(544, 98);
            RibbonBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
            RibbonBar2.TabIndex = 5;
            RibbonBar2.Text = "Stopwatch Options";
            RibbonBar2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            RibbonBar2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer1
            // 
            ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer1.ItemSpacing = 6;
            ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            ItemContainer1.Name = "ItemContainer1";
            ItemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { ItemContainer2, cb_HideSectors, cb_ShowPitEntryStatus, cb_ShowPitExitStatus });
            ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // ItemContainer2
            // 
            ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            ItemContainer2.Name = "ItemContainer2";
            ItemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { LabelItem1, tb_CarNumber });
            ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // LabelItem1
            // 
            LabelItem1.Name = "LabelItem1";
            LabelItem1.Text = "Car Number:";
            // 
            // tb_CarNumber
            // 
            tb_CarNumber.GlobalItem = false;
            tb_CarNumber.Name = "tb_CarNumber";
            tb_CarNumber.Text = "TextBoxItem1";
            tb_CarNumber.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            tb_CarNumber.WatermarkColor = System.Drawing.SystemColors.GrayText;
            // 
            // cb_HideSectors
            // 
            cb_HideSectors.GlobalItem = false;
            cb_HideSectors.Name = "cb_HideSectors";
            cb_HideSectors.Text = "Hide Sectors";
            // 
            // cb_ShowPitEntryStatus
            // 
            cb_ShowPitEntryStatus.GlobalItem = false;
            cb_ShowPitEntryStatus.Name = "cb_ShowPitEntryStatus";
            cb_ShowPitEntryStatus.Text = "Show Pit Entry Status";
            // 
            // cb_ShowPitExitStatus
            // 
            cb_ShowPitExitStatus.GlobalItem = false;
            cb_ShowPitExitStatus.Name = "cb_ShowPitExitStatus";
            cb_ShowPitExitStatus.Text = "Show Pit Exit Status";
            // 
            // btn_EditLoopTimes
            // 
            btn_EditLoopTimes.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            btn_EditLoopTimes.Image = Properties.Resources.Strategy_48;
            btn_EditLoopTimes.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            btn_EditLoopTimes.Name = "btn_EditLoopTimes";
            btn_EditLoopTimes.Text = "Edit Sector and Loops";
            btn_EditLoopTimes.Click += HandleEditLoopTimes;
            // 
            // LayoutGroup1
            // 
            LayoutGroup1.Height = 100;
            LayoutGroup1.MinSize = new System.Drawing.Size(120, 32);
            LayoutGroup1.Name = "LayoutGroup1";
            LayoutGroup1.TextPosition = DevComponents.DotNetBar.Layout.eLayoutPosition.Left;
            LayoutGroup1.Width = 200;
            // 
            // LayoutSpacerItem1
            // 
            LayoutSpacerItem1.Height = 32;
            LayoutSpacerItem1.Name = "LayoutSpacerItem1";
            LayoutSpacerItem1.Width = 32;
            // 
            // lbl_SectorLocation
            // 
            lbl_SectorLocation.AutoSize = true;
            lbl_SectorLocation.Dock = System.Windows.Forms.DockStyle.Fill;
            lbl_SectorLocation.Font = new System.Drawing.Font("Microsoft Sans Serif", 111.766F);
            lbl_SectorLocation.Location = new System.Drawing.Point(0, 388);
            lbl_SectorLocation.Margin = new System.Windows.Forms.Padding(0);
            lbl_SectorLocation.Name = "lbl_SectorLocation";
            lbl_SectorLocation.ReferenceText = "";
            lbl_SectorLocation.Size = new System.Drawing.Size(311, 389);
            lbl_SectorLocation.TabIndex = 0;
            lbl_SectorLocation.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // TableLayoutPanel1
            // 
            TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            TableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            TableLayoutPanel1.Name = "TableLayoutPanel1";
            TableLayoutPanel1.BackColor = System.Drawing.Color.Black;
            TableLayoutPanel1.Size = new System.Drawing.Size(1244, 777);
            TableLayoutPanel1.TabIndex = 6;
            // 
            // lbl_CarNumber
            // 
            lbl_CarNumber.AutoSize = true;
            lbl_CarNumber.Dock = System.Windows.Forms.DockStyle.Fill;
            lbl_CarNumber.Font = new System.Drawing.Font("Microsoft Sans Serif", 300F);
            lbl_CarNumber.Location = new System.Drawing.Point(0, 0);
            lbl_CarNumber.Margin = new System.Windows.Forms.Padding(0);
            lbl_CarNumber.Name = "lbl_CarNumber";
            lbl_CarNumber.TabIndex = 1;
            lbl_CarNumber.Text = "24";
            lbl_CarNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // AdvancedCarStopwatchWorksheetControl
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            Controls.Add(RibbonBar2);
            Controls.Add(TableLayoutPanel1);
            Size = new System.Drawing.Size(1244, 777);
            TableLayoutPanel1.ResumeLayout(false);
            TableLayoutPanel1.PerformLayout();
            ResumeLayout(false);
        }

        #endregion
        private DevComponents.DotNetBar.RibbonBar RibbonBar2;
        private DevComponents.DotNetBar.ItemContainer ItemContainer1;
        private DevComponents.DotNetBar.ItemContainer ItemContainer2;
        private DevComponents.DotNetBar.LabelItem LabelItem1;
        private DevComponents.DotNetBar.TextBoxItem tb_CarNumber;
        private DevComponents.DotNetBar.CheckBoxItem cb_HideSectors;
        private DevComponents.DotNetBar.CheckBoxItem cb_ShowPitEntryStatus;
        private DevComponents.DotNetBar.CheckBoxItem cb_ShowPitExitStatus;
        private DevComponents.DotNetBar.Layout.LayoutGroup LayoutGroup1;
        private DevComponents.DotNetBar.Layout.LayoutSpacerItem LayoutSpacerItem1;
        private System.Windows.Forms.TableLayoutPanel TableLayoutPanel1;
        private BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText lbl_SectorLocation;
        private BeldeVel.Core.WinForms.Controls.LabelWithAutoSizeText lbl_CarNumber;
        private DevComponents.DotNetBar.ButtonItem btn_EditLoopTimes;
    }
}
