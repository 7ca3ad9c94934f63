using DevComponents.DotNetBar;

namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch;

partial class AdvancedCarStopwatchEditLoopTimesForm
{
	/// <summary>
	/// Required designer variable.
	/// </summary>
	private System.ComponentModel.IContainer components = null;

	private LoopTimesDgv dgv_ReferenceTimes;

	private ButtonX btn_Close;
	private ButtonX btn_Delete;
	private ButtonX btn_Export;
	private ButtonX btn_Import;
	private System.Windows.Forms.GroupBox gb_sectortimes;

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
			this.components = new System.ComponentModel.Container();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
			this.btn_Close = new DevComponents.DotNetBar.ButtonX();
			this.btn_Delete = new DevComponents.DotNetBar.ButtonX();
			this.btn_Import = new DevComponents.DotNetBar.ButtonX();
			this.btn_Export = new DevComponents.DotNetBar.ButtonX();
			this.gb_sectortimes = new System.Windows.Forms.GroupBox();
			this.dgv_ReferenceTimes = new LoopTimesDgv(this.components);
			this.gb_sectortimes.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.dgv_ReferenceTimes)).BeginInit();
			this.SuspendLayout();
			// 
			// btn_Close
			// 
			this.btn_Close.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Close.ColorTable = DevComponents.DotNetBar.eButtonColor.OfficeMobile2014;
			this.btn_Close.Location = new System.Drawing.Point(30, 384);
			this.btn_Close.Name = "btn_Close";
			this.btn_Close.Size = new System.Drawing.Size(75, 23);
			this.btn_Close.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.btn_Close.TabIndex = 1;
			this.btn_Close.Text = "Close";
			this.btn_Close.Click += new System.EventHandler(this.btn_Close_Click);
			// 
			// btn_Delete
			// 
			this.btn_Delete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Delete.ColorTable = DevComponents.DotNetBar.eButtonColor.OfficeMobile2014;
			this.btn_Delete.Location = new System.Drawing.Point(285, 384);
			this.btn_Delete.Name = "btn_Delete";
			this.btn_Delete.Size = new System.Drawing.Size(75, 23);
			this.btn_Delete.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.btn_Delete.TabIndex = 1;
			this.btn_Delete.Text = "Delete";
			this.btn_Delete.Click += new System.EventHandler(this.btn_Delete_Click);
			// 
			// btn_Import
			// 
			this.btn_Import.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Import.ColorTable = DevComponents.DotNetBar.eButtonColor.OfficeMobile2014;
			this.btn_Import.Location = new System.Drawing.Point(115, 384);
			this.btn_Import.Name = "btn_Import";
			this.btn_Import.Size = new System.Drawing.Size(75, 23);
			this.btn_Import.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.btn_Import.TabIndex = 1;
			this.btn_Import.Text = "Import";
			this.btn_Import.Click += new System.EventHandler(this.btn_Import_Click);
			// 
			// btn_Export
			// 
			this.btn_Export.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btn_Export.ColorTable = DevComponents.DotNetBar.eButtonColor.OfficeMobile2014;
			this.btn_Export.Location = new System.Drawing.Point(200, 384);
			this.btn_Export.Name = "btn_Export";
			this.btn_Export.Size = new System.Drawing.Size(75, 23);
			this.btn_Export.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.btn_Export.TabIndex = 1;
			this.btn_Export.Text = "Export";
			this.btn_Export.Click += new System.EventHandler(this.btn_Export_Click);
			// 
			// gb_sectortimes
			// 
			this.gb_sectortimes.Controls.Add(this.dgv_ReferenceTimes);
			this.gb_sectortimes.Location = new System.Drawing.Point(12, 12);
			this.gb_sectortimes.Name = "gb_sectortimes";
			this.gb_sectortimes.Size = new System.Drawing.Size(360, 366);
			this.gb_sectortimes.TabIndex = 4;
			this.gb_sectortimes.TabStop = false;
			this.gb_sectortimes.Text = "Loops";
			// 
			// dgv_ReferenceTimes
			// 
			this.dgv_ReferenceTimes.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			this.dgv_ReferenceTimes.BackgroundColor = System.Drawing.Color.White;
			this.dgv_ReferenceTimes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
			dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
			dataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window;
			dataGridViewCellStyle4.Font = new System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black;
			dataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black;
			dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.dgv_ReferenceTimes.DefaultCellStyle = dataGridViewCellStyle4;
			this.dgv_ReferenceTimes.Dock = System.Windows.Forms.DockStyle.Top;
			this.dgv_ReferenceTimes.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(170)))), ((int)(((byte)(170)))), ((int)(((byte)(170)))));
			this.dgv_ReferenceTimes.Location = new System.Drawing.Point(3, 18);
			this.dgv_ReferenceTimes.Name = "dgv_ReferenceTimes";
			this.dgv_ReferenceTimes.RowHeadersVisible = false;
			this.dgv_ReferenceTimes.Size = new System.Drawing.Size(354, 282);
			this.dgv_ReferenceTimes.TabIndex = 0;
			// 
			// WECPitStopwatchEditLoopTimesForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(384, 411);
			this.Controls.Add(this.gb_sectortimes);
			this.Controls.Add(this.btn_Close);
			this.Controls.Add(this.btn_Import);
			this.Controls.Add(this.btn_Export);
			this.Controls.Add(this.btn_Delete);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.MaximumSize = new System.Drawing.Size(400, 450);
			this.MinimizeBox = false;
			this.Name = "WECPitStopwatchEditLoopTimesForm";
			this.Text = "Edit Loops";
			this.gb_sectortimes.ResumeLayout(false);
			this.gb_sectortimes.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.dgv_ReferenceTimes)).EndInit();
			this.ResumeLayout(false);

	}

	#endregion
}
