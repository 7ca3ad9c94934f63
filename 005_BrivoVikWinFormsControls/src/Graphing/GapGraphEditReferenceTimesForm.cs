/*
 * Dialog that edits the reference for gap calculation: either one lap time or a table of sector
 * times, chosen by two radio buttons. The constructor binds the lap text box and sector radio
 * button to LapTimeForReference and EnableSectorUpdate, then loads the caller's values. The
 * read-only reference lap box shows the summed sector times and is refreshed after construction,
 * each cell edit and each import. Import and export move the list through a .gst XML file, and
 * Close returns OK so the caller can read the three public properties.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms;

using BeldeVel.Core.WinForms.Helpers;
using System.ComponentModel.Design;
using System.Linq;
using System.Xml;

namespace BrivoVik.WinFormsControls.Graphing;

public class GapGraphEditReferenceTimesForm : BaseHHForm
{

	#region Global Variables
	private double _lapTime;
	private IList<GapGraphSectorTime> _sectorTimes = new BindingList<GapGraphSectorTime>();
	private bool _useSectorTimes = true;
	#endregion

	#region Controls
	private IContainer components;
	private ReferenceTimesDgv dgv_ReferenceTimes;
	private DevComponents.DotNetBar.ButtonX btn_Close;
	private DevComponents.DotNetBar.ButtonX btn_Export;
	private DevComponents.DotNetBar.ButtonX btn_Import;
	private GroupBox gb_sectortimes;
	private GroupBox groupBox2;
	private RadioButton rb_Sectorcalculationenabled;
	private RadioButton rb_Lapcalculationenabled;
	private TextBox tb_refLapTime;
	private Label label1;
	private TextBox tb_ReferenceLap;
	#endregion

	#region Constructor
	public GapGraphEditReferenceTimesForm(IList<GapGraphSectorTime> aSectorTimes, bool aSectEnabled, double aRefLap)
	{

		InitializeComponent();
		// Binds the lap text box to the reference lap time property.
		tb_refLapTime.DataBindings.Add("Text", this, "LapTimeForReference", true, DataSourceUpdateMode.OnPropertyChanged);
		rb_Sectorcalculationenabled.DataBindings.Add("Checked", this, "EnableSectorUpdate", true, DataSourceUpdateMode.OnPropertyChanged);
		_sectorTimes = aSectorTimes;
		_useSectorTimes = aSectEnabled;
		_lapTime = aRefLap;
		// BindingList wraps the list it is given rather than copying it, so grid edits, additions
		// and deletions land in the caller's list; the lambda builds the object for each new grid
		// row.
		dgv_ReferenceTimes.SetDataSource(new BindingList<GapGraphSectorTime>(_sectorTimes), () => new GapGraphSectorTime());
		// Checking the lap radio button unchecks the sector one in the same group box, which fires
		// CheckedChanged; when sectors are enabled nothing changes and no event fires, so
		// SetEnabledStatus is also called explicitly below.
		rb_Lapcalculationenabled.Checked = !aSectEnabled;

		SetReferenceLapTime();
		SetEnabledStatus(_useSectorTimes);

	}
	#endregion

	#region Properties

	public IList<GapGraphSectorTime> SectorTimes
	{
		get { return _sectorTimes; }
	}

	public bool EnableSectorUpdate
	{
		get => _useSectorTimes;
		set
		{
			if (_useSectorTimes == value) return;
			_useSectorTimes = value;
		}
	}


	public double LapTimeForReference
	{
		get { return _lapTime; }
		set { _lapTime = value; }
	}

	#endregion

	#region UI
	private void btn_Close_Click(object sender, EventArgs e)
	{
		DialogResult = DialogResult.OK;
		this.Close();
	}
	private void btn_Import_Click(object sender, EventArgs e)
	{
		string path = FileHelperFunctionsWinForms.GetLoadFilePath("Sector times (*.gst)|*.gst", "");
		// An empty path means the file dialog was cancelled.
		if (path == "")
			return;
		XmlDocument doc = new XmlDocument();
		doc.Load(path);
		XmlNode root = doc.SelectSingleNode("GapGraphSectorTimes");
		List<GapGraphSectorTime> sTimesTmp = new List<GapGraphSectorTime>();
		foreach (XmlElement element in root.ChildNodes)
		{
			if (element.Name == "Sectors")
			{
				XMLHelperFunctions.LoadISaveableList(sTimesTmp, element, "Times");
				// Refilled in place rather than replaced, so the caller's list and SectorTimes
				// both see the imported times.
				_sectorTimes.Clear();
				foreach (var item in sTimesTmp)
				{
					_sectorTimes.Add(item);
				}
				dgv_ReferenceTimes.SetDataSource(new BindingList<GapGraphSectorTime>(_sectorTimes), () => new GapGraphSectorTime());
				SetReferenceLapTime();
			}
		}
	}

	private void btn_Export_Click(object sender, EventArgs e)
	{
		string path = FileHelperFunctionsWinForms.GetSaveFilePath("Sector times (*.gst)|*.gst", ".gst", "");
		if (path == "")
			return;
		XmlWriterSettings settings = new XmlWriterSettings();
		settings.Indent = true;
		// Makes disposing the writer at the end of the using block also close the file.
		settings.CloseOutput = true;
		using (XmlWriter writer = XmlWriter.Create(path, settings))
		{
			XmlDocument doc = new XmlDocument();
			XmlElement root = doc.CreateElement("GapGraphSectorTimes");

			XmlElement sectorsContainer = root.OwnerDocument.CreateElement("Sectors");
			root.AppendChild(sectorsContainer);
			XMLHelperFunctions.SaveISaveableList(_sectorTimes.Cast<ISaveableToXML>().ToList(), sectorsContainer, "Times");
			doc.AppendChild(root);
			doc.WriteTo(writer);
		}

		System.Windows.Forms.MessageBox.Show("Sector times succesfully exported");
	}

	private void dgv_ReferenceTimes_CellEndEdit(object sender, DataGridViewCellEventArgs e)
	{
		SetReferenceLapTime();
	}
	#endregion

	#region Private Functions
	private void SetReferenceLapTime()
	{
		// Sums every sector time, e.g. 30.5 + 28.25 + 31.25 shows 90; an empty list shows 0. The
		// text uses the current culture.
		var lapTime = 0.0;
		foreach (var time in _sectorTimes)
		{
			lapTime += time.TimesSect;
		}
		tb_ReferenceLap.Text = lapTime.ToString();
	}
	#endregion

	private void dgv_ReferenceTimes_MouseDoubleClick(object sender, MouseEventArgs e)
	{
		// Also wired to MouseClick; with one row or none there is nothing to delete.
		if (dgv_ReferenceTimes.Rows.Count <= 1) return;

		foreach (DataGridViewCell cell in dgv_ReferenceTimes.SelectedCells)
		{
			// Only a right-button click deletes, and only rows of selected cells that are not the
			// new-row placeholder.
			if (cell.RowIndex >= 0 && cell.Selected && e.Button == MouseButtons.Right)
			{
				if (dgv_ReferenceTimes.Rows[cell.RowIndex].IsNewRow == false)
				{
					dgv_ReferenceTimes.Rows.RemoveAt(cell.RowIndex);
				}
			}
		}
	}

	private void dgv_ReferenceTimes_CellContentClick(object sender, DataGridViewCellEventArgs e)
	{

	}

	private void _rbSectorcalculationenabled_CheckedChanged(object sender, EventArgs e)
	{
		SetEnabledStatus(rb_Sectorcalculationenabled.Checked);
	}

	#region Private Events

	private void SetEnabledStatus(bool isEnabled)
	{
		// The lap text box and the grid are enabled in opposite states, so only the chosen
		// reference source can be edited; grid text is grayed while disabled.
		tb_refLapTime.Enabled = !isEnabled;
		dgv_ReferenceTimes.Enabled = isEnabled;

		if (isEnabled)
		{
			dgv_ReferenceTimes.ForeColor = Color.Black;
		}
		else
		{
			dgv_ReferenceTimes.ForeColor = Color.Gray;
		}
	}

	#endregion

	#region Designer

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent()
	{
		components = new Container();
		DataGridViewCellStyle cellStyle = new DataGridViewCellStyle();
		btn_Close = new DevComponents.DotNetBar.ButtonX();
		btn_Import = new DevComponents.DotNetBar.ButtonX();
		btn_Export = new DevComponents.DotNetBar.ButtonX();
		gb_sectortimes = new GroupBox();
		label1 = new Label();
		tb_ReferenceLap = new TextBox();
		dgv_ReferenceTimes = new ReferenceTimesDgv(components);
		groupBox2 = new GroupBox();
		tb_refLapTime = new TextBox();
		rb_Sectorcalculationenabled = new RadioButton();
		rb_Lapcalculationenabled = new RadioButton();
		gb_sectortimes.SuspendLayout();
		((ISupportInitialize)dgv_ReferenceTimes).BeginInit();
		groupBox2.SuspendLayout();
		SuspendLayout();
		// 
		// btn_Close
		// 
		btn_Close.AccessibleRole = AccessibleRole.PushButton;
		btn_Close.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
		btn_Close.Location = new Point(39, 356);
		btn_Close.Name = "btn_Close";
		btn_Close.Size = new Size(75, 23);
		btn_Close.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
		btn_Close.TabIndex = 1;
		btn_Close.Text = "Close";
		btn_Close.Click += new EventHandler(btn_Close_Click);
		// 
		// btn_Import
		// 
		btn_Import.AccessibleRole = AccessibleRole.PushButton;
		btn_Import.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
		btn_Import.Location = new Point(122, 356);
		btn_Import.Name = "btn_Import";
		btn_Import.Size = new Size(75, 23);
		btn_Import.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
		btn_Import.TabIndex = 1;
		btn_Import.Text = "Import";
		btn_Import.Click += new EventHandler(btn_Import_Click);
		// 
		// btn_Export
		// 
		btn_Export.AccessibleRole = AccessibleRole.PushButton;
		btn_Export.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
		btn_Export.Location = new Point(205, 356);
		btn_Export.Name = "btn_Export";
		btn_Export.Size = new Size(75, 23);
		btn_Export.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
		btn_Export.TabIndex = 1;
		btn_Export.Text = "Export";
		btn_Export.Click += new EventHandler(btn_Export_Click);
		// 
		// gb_sectortimes
		// 
		gb_sectortimes.Controls.Add(label1);
		gb_sectortimes.Controls.Add(tb_ReferenceLap);
		gb_sectortimes.Controls.Add(dgv_ReferenceTimes);
		gb_sectortimes.Location = new Point(12, 93);
		gb_sectortimes.Name = "gb_sectortimes";
		gb_sectortimes.Size = new Size(284, 254);
		gb_sectortimes.TabIndex = 4;
		gb_sectortimes.TabStop = false;
		gb_sectortimes.Text = "Reference Sector Times";
		// 
		// label1
		// 
		label1.AutoSize = true;
		label1.Location = new Point(49, 227);
		label1.Name = "label1";
		label1.Size = new Size(106, 13);
		label1.TabIndex = 5;
		label1.Text = "Reference Lap Time";
		// 
		// tb_ReferenceLap
		// 
		tb_ReferenceLap.Enabled = false;
		tb_ReferenceLap.Location = new Point(157, 224);
		tb_ReferenceLap.Name = "tb_ReferenceLap";
		tb_ReferenceLap.ReadOnly = true;
		tb_ReferenceLap.Size = new Size(67, 22);
		tb_ReferenceLap.TabIndex = 4;
		// 
		// dgv_ReferenceTimes
		// 
		dgv_ReferenceTimes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
		dgv_ReferenceTimes.BackgroundColor = Color.White;
		dgv_ReferenceTimes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
		cellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
		cellStyle.BackColor = SystemColors.Window;
		cellStyle.Font = new Font("Segoe UI", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
		cellStyle.ForeColor = Color.Black;
		cellStyle.SelectionBackColor = SystemColors.Highlight;
		cellStyle.SelectionForeColor = Color.Black;
		cellStyle.WrapMode = DataGridViewTriState.False;
		dgv_ReferenceTimes.DefaultCellStyle = cellStyle;
		dgv_ReferenceTimes.Dock = DockStyle.Top;
		dgv_ReferenceTimes.GridColor = Color.FromArgb(170, 170, 170);
		dgv_ReferenceTimes.Location = new Point(3, 18);
		dgv_ReferenceTimes.Name = "dgv_ReferenceTimes";
		dgv_ReferenceTimes.RowHeadersVisible = false;
		dgv_ReferenceTimes.Size = new Size(278, 200);
		dgv_ReferenceTimes.TabIndex = 0;
		dgv_ReferenceTimes.CellContentClick += new DataGridViewCellEventHandler(dgv_ReferenceTimes_CellContentClick);
		dgv_ReferenceTimes.CellEndEdit += new DataGridViewCellEventHandler(dgv_ReferenceTimes_CellEndEdit);
		dgv_ReferenceTimes.MouseClick += new MouseEventHandler(dgv_ReferenceTimes_MouseDoubleClick);
		dgv_ReferenceTimes.MouseDoubleClick += new MouseEventHandler(dgv_ReferenceTimes_MouseDoubleClick);
		// 
		// groupBox2
		// 
		groupBox2.Controls.Add(tb_refLapTime);
		groupBox2.Controls.Add(rb_Sectorcalculationenabled);
		groupBox2.Controls.Add(rb_Lapcalculationenabled);
		groupBox2.Location = new Point(12, 12);
		groupBox2.Name = "groupBox2";
		groupBox2.Size = new Size(284, 75);
		groupBox2.TabIndex = 5;
		groupBox2.TabStop = false;
		groupBox2.Text = "Gap Calculation";
		// 
		// tb_refLapTime
		// 
		tb_refLapTime.Enabled = false;
		tb_refLapTime.Location = new Point(160, 20);
		tb_refLapTime.Name = "tb_refLapTime";
		tb_refLapTime.Size = new Size(67, 22);
		tb_refLapTime.TabIndex = 3;
		// 
		// rb_Sectorcalculationenabled
		// 
		rb_Sectorcalculationenabled.AutoSize = true;
		rb_Sectorcalculationenabled.Checked = true;
		rb_Sectorcalculationenabled.Location = new Point(31, 44);
		rb_Sectorcalculationenabled.Name = "rb_Sectorcalculationenabled";
		rb_Sectorcalculationenabled.Size = new Size(143, 17);
		rb_Sectorcalculationenabled.TabIndex = 1;
		rb_Sectorcalculationenabled.TabStop = true;
		rb_Sectorcalculationenabled.Text = "Reference Sector Times";
		rb_Sectorcalculationenabled.UseVisualStyleBackColor = true;
		rb_Sectorcalculationenabled.CheckedChanged += new EventHandler(_rbSectorcalculationenabled_CheckedChanged);
		// 
		// rb_Lapcalculationenabled
		// 
		rb_Lapcalculationenabled.AutoSize = true;
		rb_Lapcalculationenabled.Location = new Point(31, 21);
		rb_Lapcalculationenabled.Name = "rb_Lapcalculationenabled";
		rb_Lapcalculationenabled.Size = new Size(124, 17);
		rb_Lapcalculationenabled.TabIndex = 0;
		rb_Lapcalculationenabled.Text = "Reference Lap Time";
		rb_Lapcalculationenabled.UseVisualStyleBackColor = true;
		// 
		// GapGraphEditReferenceTimesForm
		// 
		AutoScaleDimensions = new SizeF(6F, 13F);
		AutoScaleMode = AutoScaleMode.Font;
		ClientSize = new Size(308, 388);
		Controls.Add(groupBox2);
		Controls.Add(gb_sectortimes);
		Controls.Add(btn_Close);
		Controls.Add(btn_Import);
		Controls.Add(btn_Export);
		FormBorderStyle = FormBorderStyle.FixedSingle;
		MaximizeBox = false;
		MaximumSize = new Size(324, 427);
		MinimizeBox = false;
		Name = "GapGraphEditReferenceTimesForm";
		Text = "Edit Reference Times";
		gb_sectortimes.ResumeLayout(false);
		gb_sectortimes.PerformLayout();
		((ISupportInitialize)dgv_ReferenceTimes).EndInit();
		groupBox2.ResumeLayout(false);
		groupBox2.PerformLayout();
		ResumeLayout(false);
	}

	#endregion

}
