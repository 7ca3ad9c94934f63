namespace BrivoVik.WinFormsControls.IndycarTelemetryReader
{
	partial class IndycarTelemetryExporterControl
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.labelX1 = new DevComponents.DotNetBar.LabelX();
			this.tb_BaseExportDirectory = new System.Windows.Forms.TextBox();
			this.tb_TimezoneOffset = new System.Windows.Forms.TextBox();
			this.labelX2 = new DevComponents.DotNetBar.LabelX();
			this.btn_Export = new DevComponents.DotNetBar.ButtonX();
			this.btn_TimedExport = new DevComponents.DotNetBar.ButtonX();
			this.labelX4 = new DevComponents.DotNetBar.LabelX();
			this.lbl_TimeZoneOffset = new DevComponents.DotNetBar.LabelX();
			this.labelX6 = new DevComponents.DotNetBar.LabelX();
			this.cmb_ExportSource = new DevComponents.DotNetBar.Controls.ComboBoxEx();
			this.button1 = new System.Windows.Forms.Button();
			this.cb_ExportPDS = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.cb_ExportPiAscii = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.cb_ExportCSV = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.cb_OffsetFromFeed = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.tb_interval = new System.Windows.Forms.TextBox();
			this.chb_UseTimeOfDayToLinkLaps = new DevComponents.DotNetBar.Controls.CheckBoxX();
			this.SuspendLayout();
			// 
			// labelX1
			// 
			this.labelX1.AutoSize = true;
			this.labelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.labelX1.Location = new System.Drawing.Point(24, 20);
			this.labelX1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.labelX1.Name = "labelX1";
			this.labelX1.Size = new System.Drawing.Size(91, 18);
			this.labelX1.TabIndex = 7;
			this.labelX1.Text = "Export Directory:";
			// 
			// tb_BaseExportDirectory
			// 
			this.tb_BaseExportDirectory.Location = new System.Drawing.Point(130, 17);
			this.tb_BaseExportDirectory.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.tb_BaseExportDirectory.Name = "tb_BaseExportDirectory";
			this.tb_BaseExportDirectory.Size = new System.Drawing.Size(424, 23);
			this.tb_BaseExportDirectory.TabIndex = 1;
			// 
			// tb_TimezoneOffset
			// 
			this.tb_TimezoneOffset.Location = new System.Drawing.Point(121, 174);
			this.tb_TimezoneOffset.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.tb_TimezoneOffset.Name = "tb_TimezoneOffset";
			this.tb_TimezoneOffset.Size = new System.Drawing.Size(68, 23);
			this.tb_TimezoneOffset.TabIndex = 4;
			// 
			// labelX2
			// 
			this.labelX2.AutoSize = true;
			this.labelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.labelX2.Location = new System.Drawing.Point(47, 50);
			this.labelX2.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.labelX2.Name = "labelX2";
			this.labelX2.Size = new System.Drawing.Size(68, 18);
			this.labelX2.TabIndex = 6;
			this.labelX2.Text = "Export Type:";
			// 
			// btn_Export
			// 
			this.btn_Export.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Export.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btn_Export.Location = new System.Drawing.Point(121, 219);
			this.btn_Export.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.btn_Export.Name = "btn_Export";
			this.btn_Export.Size = new System.Drawing.Size(106, 40);
			this.btn_Export.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btn_Export.TabIndex = 5;
			this.btn_Export.Text = "Manual Export";
			this.btn_Export.Click += new System.EventHandler(this.btn_Export_Click);
			// 
			// btn_TimedExport
			// 
			this.btn_TimedExport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_TimedExport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btn_TimedExport.Location = new System.Drawing.Point(236, 219);
			this.btn_TimedExport.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.btn_TimedExport.Name = "btn_TimedExport";
			this.btn_TimedExport.Size = new System.Drawing.Size(106, 40);
			this.btn_TimedExport.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btn_TimedExport.TabIndex = 5;
			this.btn_TimedExport.Text = "Start Auto Export";
			this.btn_TimedExport.Click += new System.EventHandler(this.btn_TimedExport_Click);
			// 
			// labelX4
			// 
			this.labelX4.AutoSize = true;
			this.labelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.labelX4.Location = new System.Drawing.Point(35, 78);
			this.labelX4.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.labelX4.Name = "labelX4";
			this.labelX4.Size = new System.Drawing.Size(78, 18);
			this.labelX4.TabIndex = 0;
			this.labelX4.Text = "Export Source:";
			// 
			// lbl_TimeZoneOffset
			// 
			this.lbl_TimeZoneOffset.AutoSize = true;
			this.lbl_TimeZoneOffset.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lbl_TimeZoneOffset.Location = new System.Drawing.Point(21, 175);
			this.lbl_TimeZoneOffset.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.lbl_TimeZoneOffset.Name = "lbl_TimeZoneOffset";
			this.lbl_TimeZoneOffset.Size = new System.Drawing.Size(92, 18);
			this.lbl_TimeZoneOffset.TabIndex = 1;
			this.lbl_TimeZoneOffset.Text = "Timezone Offset:";
			// 
			// labelX6
			// 
			this.labelX6.AutoSize = true;
			this.labelX6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.labelX6.Location = new System.Drawing.Point(4, 108);
			this.labelX6.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.labelX6.Name = "labelX6";
			this.labelX6.Size = new System.Drawing.Size(112, 18);
			this.labelX6.TabIndex = 1;
			this.labelX6.Text = "Export interval [min]:";
			// 
			// cmb_ExportSource
			// 
			this.cmb_ExportSource.DisplayMember = "Text";
			this.cmb_ExportSource.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
			this.cmb_ExportSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmb_ExportSource.ForeColor = System.Drawing.Color.Black;
			this.cmb_ExportSource.FormattingEnabled = true;
			this.cmb_ExportSource.ItemHeight = 14;
			this.cmb_ExportSource.Location = new System.Drawing.Point(130, 75);
			this.cmb_ExportSource.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.cmb_ExportSource.Name = "cmb_ExportSource";
			this.cmb_ExportSource.Size = new System.Drawing.Size(140, 20);
			this.cmb_ExportSource.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.cmb_ExportSource.TabIndex = 2;
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(561, 17);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(29, 25);
			this.button1.TabIndex = 8;
			this.button1.Text = "...";
			this.button1.UseVisualStyleBackColor = true;
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// cb_ExportPDS
			// 
			this.cb_ExportPDS.AutoSize = true;
			this.cb_ExportPDS.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.cb_ExportPDS.Location = new System.Drawing.Point(130, 49);
			this.cb_ExportPDS.Name = "cb_ExportPDS";
			this.cb_ExportPDS.Size = new System.Drawing.Size(44, 18);
			this.cb_ExportPDS.TabIndex = 9;
			this.cb_ExportPDS.Text = "PDS";
			// 
			// cb_ExportPiAscii
			// 
			this.cb_ExportPiAscii.AutoSize = true;
			this.cb_ExportPiAscii.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.cb_ExportPiAscii.Location = new System.Drawing.Point(183, 49);
			this.cb_ExportPiAscii.Name = "cb_ExportPiAscii";
			this.cb_ExportPiAscii.Size = new System.Drawing.Size(63, 18);
			this.cb_ExportPiAscii.TabIndex = 10;
			this.cb_ExportPiAscii.Text = "Pi ASCII";
			// 
			// cb_ExportCSV
			// 
			this.cb_ExportCSV.AutoSize = true;
			this.cb_ExportCSV.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.cb_ExportCSV.Location = new System.Drawing.Point(256, 49);
			this.cb_ExportCSV.Name = "cb_ExportCSV";
			this.cb_ExportCSV.Size = new System.Drawing.Size(44, 18);
			this.cb_ExportCSV.TabIndex = 11;
			this.cb_ExportCSV.Text = "CSV";
			// 
			// cb_OffsetFromFeed
			// 
			this.cb_OffsetFromFeed.AutoSize = true;
			this.cb_OffsetFromFeed.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.cb_OffsetFromFeed.Location = new System.Drawing.Point(206, 179);
			this.cb_OffsetFromFeed.Name = "cb_OffsetFromFeed";
			this.cb_OffsetFromFeed.Size = new System.Drawing.Size(174, 18);
			this.cb_OffsetFromFeed.TabIndex = 12;
			this.cb_OffsetFromFeed.Text = "Time offset from timing feed";
			// 
			// tb_interval
			// 
			this.tb_interval.Location = new System.Drawing.Point(130, 108);
			this.tb_interval.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.tb_interval.Name = "tb_interval";
			this.tb_interval.Size = new System.Drawing.Size(58, 23);
			this.tb_interval.TabIndex = 13;
			// 
			// chb_UseTimeOfDayToLinkLaps
			// 
			this.chb_UseTimeOfDayToLinkLaps.AutoSize = true;
			this.chb_UseTimeOfDayToLinkLaps.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.chb_UseTimeOfDayToLinkLaps.Location = new System.Drawing.Point(130, 146);
			this.chb_UseTimeOfDayToLinkLaps.Name = "chb_UseTimeOfDayToLinkLaps";
			this.chb_UseTimeOfDayToLinkLaps.Size = new System.Drawing.Size(179, 18);
			this.chb_UseTimeOfDayToLinkLaps.TabIndex = 14;
			this.chb_UseTimeOfDayToLinkLaps.Text = "Use Time Of Day To Link Laps";
			// 
			// IndycarTelemetryExporterControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.chb_UseTimeOfDayToLinkLaps);
			this.Controls.Add(this.tb_interval);
			this.Controls.Add(this.cb_OffsetFromFeed);
			this.Controls.Add(this.cb_ExportCSV);
			this.Controls.Add(this.cb_ExportPiAscii);
			this.Controls.Add(this.cb_ExportPDS);
			this.Controls.Add(this.button1);
			this.Controls.Add(this.labelX4);
			this.Controls.Add(this.lbl_TimeZoneOffset);
			this.Controls.Add(this.labelX6);
			this.Controls.Add(this.cmb_ExportSource);
			this.Controls.Add(this.btn_Export);
			this.Controls.Add(this.btn_TimedExport);
			this.Controls.Add(this.labelX2);
			this.Controls.Add(this.tb_BaseExportDirectory);
			this.Controls.Add(this.tb_TimezoneOffset);
			this.Controls.Add(this.labelX1);
			this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.Name = "IndycarTelemetryExporterControl";
			this.Size = new System.Drawing.Size(718, 408);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private DevComponents.DotNetBar.LabelX labelX1;
		private System.Windows.Forms.TextBox tb_BaseExportDirectory;
		private System.Windows.Forms.TextBox tb_TimezoneOffset;
		private DevComponents.DotNetBar.LabelX labelX2;
		private DevComponents.DotNetBar.ButtonX btn_Export;
		private DevComponents.DotNetBar.ButtonX btn_TimedExport;
		private DevComponents.DotNetBar.LabelX labelX4;
		private DevComponents.DotNetBar.LabelX lbl_TimeZoneOffset;
		private DevComponents.DotNetBar.LabelX labelX6;
		private DevComponents.DotNetBar.Controls.ComboBoxEx cmb_ExportSource;
		private System.Windows.Forms.Button button1;
		private DevComponents.DotNetBar.Controls.CheckBoxX cb_ExportPDS;
		private DevComponents.DotNetBar.Controls.CheckBoxX cb_ExportPiAscii;
		private DevComponents.DotNetBar.Controls.CheckBoxX cb_ExportCSV;
		private DevComponents.DotNetBar.Controls.CheckBoxX cb_OffsetFromFeed;
		private System.Windows.Forms.TextBox tb_interval;
		private DevComponents.DotNetBar.Controls.CheckBoxX chb_UseTimeOfDayToLinkLaps;
	}
}
