/*
 * Two WinForms user controls, each working on a RennoFen plot passed to its constructor. The first
 * shows a ribbon with a copy-to-clipboard button and three checkboxes. The checkboxes are
 * data-bound to its BlackBackground, MajorGridVisible and MinorGridVisible properties, whose
 * setters change the plot's theme or axis gridline styles and then call RefreshChart. Those
 * settings can be saved to an XML element and read back, with the read layout chosen by a version
 * number. The second control writes the visible line and scatter series of the plot's model to a
 * CSV file, two columns per series, padding shorter series with empty quoted cells.
 */
using System;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Graphing;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;

namespace BrivoVik.WinFormsControls.Graphing;

public class RennoFenBasicControls : UserControl
{
	// ReSharper disable once InconsistentNaming
	private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

	public event EventHandler BackgroundColourChanged;

	private RennoFen _plot;
	private System.ComponentModel.IContainer components;
	/// <summary>
	/// Starts from the saved settings default; the constructor applies the matching theme directly,
	/// without RefreshChart and without raising BackgroundColourChanged.
	/// </summary>
	private bool _blackBackground = Properties.Settings.Default.DefaultScoreboardBlackBackground;

	public RennoFenBasicControls(RennoFen plot):base()
	{
		InitializeComponent();
		_plot = plot;
		_plot.UpdateTheme(_blackBackground ? eRennoFenTheme.Black : eRennoFenTheme.White);

		// The bound properties dereference _plot, so these bindings must follow its assignment;
		// OnPropertyChanged pushes each checkbox change into the property at once.
		chb_MajorGrid.DataBindings.Add("CheckedBindable", this, "MajorGridVisible", true, DataSourceUpdateMode.OnPropertyChanged);
		chb_MinorGrid.DataBindings.Add("CheckedBindable", this, "MinorGridVisible", true, DataSourceUpdateMode.OnPropertyChanged);
		chb_BlackBackground.DataBindings.Add("CheckedBindable", this, "BlackBackground", true, DataSourceUpdateMode.OnPropertyChanged);
	}

	/// <summary>
	/// The bitmap is sized to the PlotView client area. If drawing fails, the method logs and
	/// returns before touching the clipboard. A failure at either step shows no alert.
	/// </summary>
	private void btn_CopyToClipboard_Click(object sender, EventArgs e)
	{
		var bitmap = new System.Drawing.Bitmap(_plot.PlotView.ClientSize.Width, _plot.PlotView.ClientSize.Height);
		try
		{
			_plot.PlotView.DrawToBitmap(bitmap, _plot.PlotView.ClientRectangle);
		}
		catch (Exception err)
		{
			_logger.Error(err, "{1F9C3418-92B8-4B06-AD43-AD382D5E2EB8}", "Error drawing graph to a bitmap");
			return;
		}

		try
		{
			Clipboard.SetImage(bitmap);
		}
		catch (Exception err)
		{
			_logger.Error(err, "{E6E961E1-80AC-414F-A344-1D4C642E8A82}", "Error copying graph bitmap to the Clipboard");
			return;
		}

		DesktopAlert.Show("The graph has been copied to your clipboard", eDesktopAlertColor.Green, eAlertPosition.BottomRight);
	}

	/// <summary>
	/// The setter ignores a repeated value, so the chart is only refreshed and
	/// BackgroundColourChanged only raised on a real change.
	/// </summary>
	public bool BlackBackground
	{
		get { return _blackBackground; }
		set
		{
			if (_blackBackground == value)
			{
				return;
			}

			_blackBackground = value;
			_plot.UpdateTheme(_blackBackground ? eRennoFenTheme.Black : eRennoFenTheme.White);
			_plot.RefreshChart();

			BackgroundColourChanged?.Invoke(this, new EventArgs());
		}
	}

	/// <summary>
	/// The getter reads only the X axis, but the setter always sets both axes together, so the X
	/// axis stands for both.
	/// </summary>
	public bool MajorGridVisible
	{
		get { return _plot.XAxis.MajorGridlineStyle == OxyPlot.LineStyle.Solid; }
		set
		{
			if (value)
			{
				_plot.XAxis.MajorGridlineStyle = OxyPlot.LineStyle.Solid;
				_plot.YAxis.MajorGridlineStyle = OxyPlot.LineStyle.Solid;
			}
			else
			{
				_plot.XAxis.MajorGridlineStyle = OxyPlot.LineStyle.None;
				_plot.YAxis.MajorGridlineStyle = OxyPlot.LineStyle.None;
			}

			_plot.RefreshChart();
		}
	}

	/// <summary>
	/// Turning the minor grid on forces the major grid on, while turning it off leaves the major
	/// grid alone. Turning the major grid off does not clear the minor grid. For example, with the
	/// major grid off, setting this to true first runs the MajorGridVisible setter, which refreshes
	/// the chart, and then refreshes the chart a second time.
	/// </summary>
	public bool MinorGridVisible
	{
		get { return _plot.XAxis.MinorGridlineStyle == OxyPlot.LineStyle.Solid; }
		set
		{
			if (value)
			{
				if (!MajorGridVisible)
				{
					MajorGridVisible = true;
				}

				_plot.XAxis.MinorGridlineStyle = OxyPlot.LineStyle.Solid;
				_plot.YAxis.MinorGridlineStyle = OxyPlot.LineStyle.Solid;
			}
			else
			{
				_plot.XAxis.MinorGridlineStyle = OxyPlot.LineStyle.None;
				_plot.YAxis.MinorGridlineStyle = OxyPlot.LineStyle.None;
			}

			_plot.RefreshChart();
		}
	}

	/// <summary>
	/// Wraps the values in a child element named RennoFenBasicControls, which is the layout version
	/// 2 of LoadFromXML expects. The major grid is stored under the name "GridVisible".
	/// </summary>
	public void SaveToXML(System.Xml.XmlElement parentXMLElement)
	{
		var thisElement = parentXMLElement.OwnerDocument.CreateElement("RennoFenBasicControls");
		parentXMLElement.AppendChild(thisElement);
		BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("BlackBackground", _blackBackground.ToString(), thisElement);
		BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("GridVisible", MajorGridVisible.ToString(), thisElement);
		BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("MinorGridVisible", MinorGridVisible.ToString(), thisElement);
	}

	/// <summary>
	/// Version 1 reads entries straight from the given element. Version 2 looks for the
	/// RennoFenBasicControls child and does nothing if it is absent. Any other version is ignored.
	/// </summary>
	public void LoadFromXML(System.Xml.XmlElement parentXMLElement, int version)
	{
		switch (version)
		{
			case 1:
			{
				LoadPropertiesFromXml(parentXMLElement);
				break;
			}
			case 2:
			{
				var me = (System.Xml.XmlElement) parentXMLElement.SelectSingleNode("RennoFenBasicControls");
				if (me != null)
				{
					LoadPropertiesFromXml(me);
				}

				break;
			}
		}
	}

	/// <summary>
	/// Entries are applied in document order and unknown names are skipped. Order matters:
	/// MinorGridVisible true turns the major grid back on, but a later GridVisible false turns it
	/// off while the minor grid stays solid. Boolean.Parse throws on text other than true or false.
	/// </summary>
	private void LoadPropertiesFromXml(System.Xml.XmlElement parentXMLElement)
	{
		for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
		{
			switch (parentXMLElement.ChildNodes[i].Name)
			{
				case "BlackBackground":
				{
					BlackBackground = Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText);
					break;
				}
				case "GridVisible":
				{
					MajorGridVisible = Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText);
					break;
				}
				case "MinorGridVisible":
				{
					MinorGridVisible = Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText);
					break;
				}
			}
		}
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && (components != null))
		{
			components.Dispose();
		}

		base.Dispose(disposing);
	}

	#region Component Designer generated code
	private void InitializeComponent()
	{
		this.rbn_BasicOptions = new DevComponents.DotNetBar.RibbonBar();
		this.btn_CopyToClipboard = new DevComponents.DotNetBar.ButtonItem();
		this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
		this.chb_BlackBackground = new DevComponents.DotNetBar.CheckBoxItem();
		this.chb_MajorGrid = new DevComponents.DotNetBar.CheckBoxItem();
		this.chb_MinorGrid = new DevComponents.DotNetBar.CheckBoxItem();
		this.SuspendLayout();
		// 
		// rbn_BasicOptions
		// 
		this.rbn_BasicOptions.AutoOverflowEnabled = true;
		this.rbn_BasicOptions.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_BasicOptions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_BasicOptions.ContainerControlProcessDialogKey = true;
		this.rbn_BasicOptions.DragDropSupport = true;
		this.rbn_BasicOptions.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
		this.btn_CopyToClipboard,
		this.itemContainer1});
		this.rbn_BasicOptions.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
		this.rbn_BasicOptions.Location = new System.Drawing.Point(16, 22);
		this.rbn_BasicOptions.Name = "rbn_BasicOptions";
		this.rbn_BasicOptions.Size = new System.Drawing.Size(194, 98);
		this.rbn_BasicOptions.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
		this.rbn_BasicOptions.TabIndex = 15;
		this.rbn_BasicOptions.Text = "Basic Options";
		this.rbn_BasicOptions.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_BasicOptions.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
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
		// itemContainer1
		// 
		this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
		this.itemContainer1.Name = "itemContainer1";
		this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
		this.chb_BlackBackground,
		this.chb_MajorGrid,
		this.chb_MinorGrid});
		this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.itemContainer1.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle;
		// 
		// chb_BlackBackground
		// 
		this.chb_BlackBackground.GlobalItem = false;
		this.chb_BlackBackground.Name = "chb_BlackBackground";
		this.chb_BlackBackground.Text = "Black Background";
		// 
		// chb_MajorGrid
		// 
		this.chb_MajorGrid.GlobalItem = false;
		this.chb_MajorGrid.Name = "chb_MajorGrid";
		this.chb_MajorGrid.Text = "Major Grid";
		// 
		// chb_MinorGrid
		// 
		this.chb_MinorGrid.GlobalItem = false;
		this.chb_MinorGrid.Name = "chb_MinorGrid";
		this.chb_MinorGrid.Text = "Minor Grid";
		// 
		// RennoFenBasicControls
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.rbn_BasicOptions);
		this.Name = "RennoFenBasicControls";
		this.Size = new System.Drawing.Size(587, 145);
		this.ResumeLayout(false);

	}
	#endregion

	private ButtonItem btn_CopyToClipboard;
	private DevComponents.DotNetBar.ItemContainer itemContainer1;
	private CheckBoxItem chb_BlackBackground;
	private CheckBoxItem chb_MajorGrid;
	private CheckBoxItem chb_MinorGrid;
	public DevComponents.DotNetBar.RibbonBar rbn_BasicOptions;
}

public class RennoFenBasicCSVExporter : UserControl
{
	// ReSharper disable once InconsistentNaming
	private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

	/// <summary>
	/// Taken from the current culture, for example ";" where the decimal separator is a comma.
	/// Numbers are written in invariant format, so they never contain a decimal comma.
	/// </summary>
	public string CSVSeparator { get; } = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator;

	private RennoFen _plot;
	private System.ComponentModel.IContainer components;

	public RennoFenBasicCSVExporter(RennoFen plot):base()
	{
		InitializeComponent();
		_plot = plot;
	}

	private void btn_ExportToCSV_Click(object sender, EventArgs e)
	{
		string CSVFilePath = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "");
		if (string.IsNullOrEmpty(CSVFilePath))
		{
			return;
		}

		// Counts points of every line and scatter series, hidden ones and undefined points
		// included. This sets the number of data rows, and any surplus rows are filled with empty
		// cells.
		int maxCount = 0;
		try
		{
			foreach (OxyPlot.Series.Series series in _plot.PlotModel.Series)
			{
				if (series is HHOxyLineSeries hhSeries)
				{
					if (hhSeries.Points.Count > maxCount)
					{
						maxCount = hhSeries.Points.Count;
					}
				}
				else if (series is OxyPlot.Series.ScatterSeries ssSeries)
				{
					if (ssSeries.Points.Count > maxCount)
					{
						maxCount = ssSeries.Points.Count;
					}
				}
			}

			using (var writer = new StreamWriter(CSVFilePath))
			{
				var listOfSeries = new System.Collections.Generic.List<System.Collections.Generic.List<PointWithString>>();

				foreach (OxyPlot.Series.Series series in _plot.PlotModel.Series)
				{
					if (series.IsVisible)
					{
						// The title is written twice, heading the series' X and Y columns. Any
						// visible series gets a list, even one that is neither line nor scatter,
						// and such a series then yields only empty cells.
						writer.Write(series.Title + CSVSeparator + series.Title + CSVSeparator);
						listOfSeries.Add(new System.Collections.Generic.List<PointWithString>());

						if (series is HHOxyLineSeries line)
						{
							for (int i = 0; i < line.Points.Count; i++)
							{
								// Undefined points are skipped, so a line series' list can be
								// shorter than its Points and later values move up a row.
								if (line.Points[i].IsDefined())
								{
									listOfSeries[listOfSeries.Count - 1].Add(
										new PointWithString(
											PropertyHelper.ToStringInvariant(line.Points[i].X),
											PropertyHelper.ToStringInvariant(line.Points[i].Y)));
								}
							}
						}
						else if (series is OxyPlot.Series.ScatterSeries scatter)
						{
							for (int i = 0; i < scatter.Points.Count; i++)
							{
								listOfSeries[listOfSeries.Count - 1].Add(
									new PointWithString(
										PropertyHelper.ToStringInvariant(scatter.Points[i].X),
										PropertyHelper.ToStringInvariant(scatter.Points[i].Y)));
							}
						}
					}
				}

				writer.WriteLine();

				// Example: series A with 3 points and B with 1 gives rows "A0x;A0y;B0x;B0y;", then
				// "A1x;A1y;"";"";", then "A2x;A2y;"";"";". Every row ends with a trailing
				// separator.
				for (int i = 0; i < maxCount; i++)
				{
					for (int j = 0; j < listOfSeries.Count; j++)
					{
						if (i < listOfSeries[j].Count)
						{
							writer.Write(listOfSeries[j][i].X + CSVSeparator + listOfSeries[j][i].Y + CSVSeparator);
						}
						else
						{
							writer.Write("\"\"" + CSVSeparator + "\"\"" + CSVSeparator);
						}
					}

					writer.WriteLine();
				}
			}

			DesktopAlert.Show("The CSV file was successfully created at: " + CSVFilePath, eDesktopAlertColor.Green, eAlertPosition.BottomRight);
		}
		catch (Exception err)
		{
			// By this point the writer has been disposed, so the partly written file can remain on
			// disk.
			_logger.Error(err, "{CBDBBF48-1004-453C-B80E-E964E2E1C6FB}", "Error exporting graph to CSV");
			DesktopAlert.Show("There was an error creating the CSV file " + CSVFilePath, eDesktopAlertColor.Red, eAlertPosition.BottomRight);
		}
	}

	#region Component Designer generated code
	/// <summary>
	/// Only the components container is disposed here; the base class handles the child controls.
	/// </summary>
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
		this.components = new System.ComponentModel.Container();
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.rbn_CSVExport = new DevComponents.DotNetBar.RibbonBar();
		this.btn_ExportToCSV = new DevComponents.DotNetBar.ButtonItem();
		this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
		this.rbn_CSVExport.AutoOverflowEnabled = true;
		this.rbn_CSVExport.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_CSVExport.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_CSVExport.ContainerControlProcessDialogKey = true;
		this.rbn_CSVExport.DragDropSupport = true;
		this.rbn_CSVExport.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
		this.btn_ExportToCSV,
		this.itemContainer1});
		this.rbn_CSVExport.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
		this.rbn_CSVExport.Location = new System.Drawing.Point(16, 22);
		this.rbn_CSVExport.Name = "rbn_BasicOptions";
		this.rbn_CSVExport.Size = new System.Drawing.Size(194, 98);
		this.rbn_CSVExport.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
		this.rbn_CSVExport.TabIndex = 15;
		this.rbn_CSVExport.Text = "Data Export";
		this.rbn_CSVExport.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		this.rbn_CSVExport.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
		// 
		// btn_ExportToCSV
		// 
		this.btn_ExportToCSV.GlobalItem = false;
		this.btn_ExportToCSV.Image = global::BrivoVik.WinFormsControls.Properties.Resources.CSVFileIcon_48;
		this.btn_ExportToCSV.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
		this.btn_ExportToCSV.Name = "btn_CopyToClipboard";
		this.btn_ExportToCSV.SubItemsExpandWidth = 14;
		this.btn_ExportToCSV.Text = "Export To CSV";
		this.btn_ExportToCSV.Click += new System.EventHandler(this.btn_ExportToCSV_Click);
	}
	#endregion

	private DevComponents.DotNetBar.ButtonItem btn_ExportToCSV;
	private DevComponents.DotNetBar.ItemContainer itemContainer1;
	public DevComponents.DotNetBar.RibbonBar rbn_CSVExport;
}
