namespace BrivoVik.StrategySimulation.Planner
{
    partial class StrategyPlannerAddTrackStatusForm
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

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.layoutControl1 = new global::DevComponents.DotNetBar.Layout.LayoutControl();
            this.tb_StartTime = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.cmb_TrackStatus = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.tb_Duration = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.layoutControlItem1 = new global::DevComponents.DotNetBar.Layout.LayoutControlItem();
            this.layoutControlItem2 = new global::DevComponents.DotNetBar.Layout.LayoutControlItem();
            this.layoutControlItem3 = new global::DevComponents.DotNetBar.Layout.LayoutControlItem();
            this.lci_Duration = new global::DevComponents.DotNetBar.Layout.LayoutControlItem();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.btn_OK = new DevComponents.DotNetBar.ButtonX();
            this.btn_Cancel = new DevComponents.DotNetBar.ButtonX();
            panel1 = new System.Windows.Forms.Panel();
            this.layoutControl1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // layoutControl1
            // 
            this.layoutControl1.BackColor = System.Drawing.Color.White;
            this.layoutControl1.Controls.Add(this.tb_StartTime);
            this.layoutControl1.Controls.Add(this.cmb_TrackStatus);
            this.layoutControl1.Controls.Add(this.tb_Duration);
            this.layoutControl1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.layoutControl1.ForeColor = System.Drawing.Color.Black;
            this.layoutControl1.Location = new System.Drawing.Point(10, 3);
            this.layoutControl1.Margin = new System.Windows.Forms.Padding(10, 3, 10, 3);
            this.layoutControl1.Name = "layoutControl1";
            // 
            // 
            // 
            this.layoutControl1.RootGroup.Items.AddRange(new global::DevComponents.DotNetBar.Layout.LayoutItemBase[] {
            this.layoutControlItem1,
            this.layoutControlItem2,
            this.lci_Duration});
            this.layoutControl1.Size = new System.Drawing.Size(317, 95);
            this.layoutControl1.TabIndex = 0;
            // 
            // tb_StartTime
            // 
            this.tb_StartTime.BackColor = System.Drawing.Color.White;
            // 
            // 
            // 
            this.tb_StartTime.Border.Class = "TextBoxBorder";
            this.tb_StartTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tb_StartTime.DisabledBackColor = System.Drawing.Color.White;
            this.tb_StartTime.ForeColor = System.Drawing.Color.Black;
            this.tb_StartTime.Location = new System.Drawing.Point(101, 33);
            this.tb_StartTime.Margin = new System.Windows.Forms.Padding(0);
            this.tb_StartTime.Name = "tb_StartTime";
            this.tb_StartTime.PreventEnterBeep = true;
            this.tb_StartTime.Size = new System.Drawing.Size(212, 22);
            this.tb_StartTime.TabIndex = 1;
            // 
            // cmb_TrackStatus
            // 
            this.cmb_TrackStatus.DisplayMember = "Text";
            this.cmb_TrackStatus.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.cmb_TrackStatus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmb_TrackStatus.ForeColor = System.Drawing.Color.Black;
            this.cmb_TrackStatus.FormattingEnabled = true;
            this.cmb_TrackStatus.ItemHeight = 16;
            this.cmb_TrackStatus.Location = new System.Drawing.Point(101, 4);
            this.cmb_TrackStatus.Margin = new System.Windows.Forms.Padding(0);
            this.cmb_TrackStatus.Name = "cmb_TrackStatus";
            this.cmb_TrackStatus.Size = new System.Drawing.Size(212, 22);
            this.cmb_TrackStatus.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2005;
            this.cmb_TrackStatus.TabIndex = 0;
            // 
            // tb_Duration
            // 
            this.tb_Duration.BackColor = System.Drawing.Color.White;
            // 
            // 
            // 
            this.tb_Duration.Border.Class = "TextBoxBorder";
            this.tb_Duration.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.tb_Duration.DisabledBackColor = System.Drawing.Color.White;
            this.tb_Duration.ForeColor = System.Drawing.Color.Black;
            this.tb_Duration.Location = new System.Drawing.Point(101, 57);
            this.tb_Duration.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
            this.tb_Duration.Name = "tb_Duration";
            this.tb_Duration.PreventEnterBeep = true;
            this.tb_Duration.Size = new System.Drawing.Size(212, 22);
            this.tb_Duration.TabIndex = 4;
            // 
            // layoutControlItem1
            // 
            this.layoutControlItem1.Control = this.cmb_TrackStatus;
            this.layoutControlItem1.Height = 29;
            this.layoutControlItem1.MinSize = new System.Drawing.Size(64, 18);
            this.layoutControlItem1.Name = "layoutControlItem1";
            this.layoutControlItem1.Text = "Track Status Type:";
            this.layoutControlItem1.Width = 100;
            this.layoutControlItem1.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Percent;
            // 
            // layoutControlItem2
            // 
            this.layoutControlItem2.Control = this.tb_StartTime;
            this.layoutControlItem2.Height = 24;
            this.layoutControlItem2.MinSize = new System.Drawing.Size(120, 0);
            this.layoutControlItem2.Name = "layoutControlItem2";
            this.layoutControlItem2.Text = "Start Time:";
            this.layoutControlItem2.Width = 100;
            this.layoutControlItem2.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Percent;
            // 
            // layoutControlItem3
            // 
            this.layoutControlItem3.Control = this.tb_Duration;
            this.layoutControlItem3.Height = 24;
            this.layoutControlItem3.MinSize = new System.Drawing.Size(120, 0);
            this.layoutControlItem3.Name = "layoutControlItem3";
            this.layoutControlItem3.Text = "Start Time:";
            this.layoutControlItem3.Width = 220;
            // 
            // lci_Duration
            // 
            this.lci_Duration.Control = this.tb_Duration;
            this.lci_Duration.Height = 30;
            this.lci_Duration.MinSize = new System.Drawing.Size(120, 0);
            this.lci_Duration.Name = "lci_Duration";
            this.lci_Duration.Text = "Duration:";
            this.lci_Duration.Width = 220;
            this.lci_Duration.WidthType = DevComponents.DotNetBar.Layout.eLayoutSizeType.Percent;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanel1.ColumnCount = 1;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.layoutControl1, 0, 0);
            this.tableLayoutPanel1.Controls.Add(panel1, 0, 1);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(337, 130);
            this.tableLayoutPanel1.TabIndex = 1;
            // 
            // panel1
            // 
            panel1.Controls.Add(this.btn_OK);
            panel1.Controls.Add(this.btn_Cancel);
            panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            panel1.Location = new System.Drawing.Point(3, 104);
            panel1.Name = "panel1";
            panel1.Size = new System.Drawing.Size(331, 23);
            panel1.TabIndex = 1;
            // 
            // btn_OK
            // 
            this.btn_OK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_OK.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb;
            this.btn_OK.Location = new System.Drawing.Point(168, 0);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new System.Drawing.Size(75, 23);
            this.btn_OK.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2005;
            this.btn_OK.TabIndex = 1;
            this.btn_OK.Text = "OK";
            this.btn_OK.Click += new System.EventHandler(this.btn_OK_Click);
            // 
            // btn_Cancel
            // 
            this.btn_Cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btn_Cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb;
            this.btn_Cancel.Location = new System.Drawing.Point(249, 0);
            this.btn_Cancel.Name = "btn_Cancel";
            this.btn_Cancel.Size = new System.Drawing.Size(75, 23);
            this.btn_Cancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2005;
            this.btn_Cancel.TabIndex = 0;
            this.btn_Cancel.Text = "Cancel";
            this.btn_Cancel.Click += new System.EventHandler(this.btn_Cancel_Click);
            // 
            // StrategyPlannerAddTrackStatusForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(337, 130);
            this.Controls.Add(this.tableLayoutPanel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AddNewProjectedTrackStatusForm";
            this.Text = "AddNewProjectedTrackStatusForm";
            this.layoutControl1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        private DevComponents.DotNetBar.Layout.LayoutControl layoutControl1;
        private DevComponents.DotNetBar.Controls.TextBoxX tb_StartTime;
        private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_TrackStatus;
        private DevComponents.DotNetBar.Controls.TextBoxX tb_Duration;
        private DevComponents.DotNetBar.Layout.LayoutControlItem layoutControlItem1;
        private DevComponents.DotNetBar.Layout.LayoutControlItem layoutControlItem2;
        private DevComponents.DotNetBar.Layout.LayoutControlItem lci_Duration;
        private DevComponents.DotNetBar.Layout.LayoutControlItem layoutControlItem3;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Panel panel1;
        private DevComponents.DotNetBar.ButtonX btn_OK;
        private DevComponents.DotNetBar.ButtonX btn_Cancel;
    }
}
