/*
 * A dialog for editing a caller-supplied list of loop entries in a grid, which can also replace
 * the list from an XML file, write it out to one, and delete selected rows. Each constructor runs
 * the same initialisation, which stores the caller's list in _loopTimes and binds the grid to it.
 * Import, duplicate checks and export all work on that one list, so the caller sees every change
 * through LoopTimes. Closing with OK is refused while any two entries share a LoopName.
 */
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;

namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch;

public partial class AdvancedCarStopwatchEditLoopTimesForm : BaseHHForm
{
	/// <summary>
	/// Replaced by the caller's list during initialisation, so this initial BindingList only stands
	/// until then.
	/// </summary>
	private IList<LoopTimes> _loopTimes = new BindingList<LoopTimes>();

	/// <summary>
	/// Set by both duplicate checks, but only the Close handler acts on it.
	/// </summary>
	private bool _anyDuplicate = false;

	public AdvancedCarStopwatchEditLoopTimesForm(IList<LoopTimes> aSectorTimes)
	{
		InitAdvancedCarStopwatchEditLoopTimesForm(aSectorTimes, false);
	}

	public AdvancedCarStopwatchEditLoopTimesForm(
		IList<LoopTimes> aSectorTimes,
		bool hideKeepColumn)
	{
		InitAdvancedCarStopwatchEditLoopTimesForm(aSectorTimes, hideKeepColumn);
	}

	public void InitAdvancedCarStopwatchEditLoopTimesForm(
		IList<LoopTimes> aSectorTimes,
		bool hideKeepColumn)
	{
		InitializeComponent();

		_loopTimes = aSectorTimes;

		// BindingList<T>(IList<T>) wraps _loopTimes instead of copying it, so rows added or
		// removed in the grid change the caller's list.
		dgv_ReferenceTimes.SetDataSource(
			new BindingList<LoopTimes>(_loopTimes), 
			() => new LoopTimes())
		;

		if (hideKeepColumn && dgv_ReferenceTimes.Columns.Contains("Keep"))
		{
			dgv_ReferenceTimes.Columns["Keep"]!.Visible = false;
		}

		dgv_ReferenceTimes.CellValidating += dgv_ReferenceTimes_CellValidating;
		dgv_ReferenceTimes.CellEndEdit += dgv_ReferenceTimes_CellEndEdit;
	}

	public IList<LoopTimes> LoopTimes => _loopTimes;

	private void btn_Close_Click(object sender, EventArgs e)
	{
		// Close stays blocked while the current loops contain a repeated loop name.
		_anyDuplicate = _loopTimes.GroupBy(x => x.LoopName)
			.Any(g => g.Count() > 1)
		;
		if (_anyDuplicate)
		{
			MessageBox.Show("Please remove duplicated value");
			return;
		}

		DialogResult = DialogResult.OK;
		Close();
	}

	private void btn_Import_Click(object sender, EventArgs e)
	{
		try
		{
			string theFileName = FileHelperFunctionsWinForms.GetLoadFilePath(@"Loops (*.acl)|*.acl", "");
			if (theFileName == "")
			{
				return;
			}

			XmlDocument theDoc = new XmlDocument();
			theDoc.Load(theFileName);

			// The root element name and the "Loops" list name must match what the Export handler
			// writes.
			XmlElement rootContainer = (XmlElement)theDoc.SelectSingleNode("AdvancedCarStopwatchLoops")!;
			List<LoopTimes> importedTimes = new List<LoopTimes>();
			// The file is read into a separate list first, so a load failure is caught before
			// _loopTimes is cleared.
			XMLHelperFunctions.LoadISaveableList(importedTimes, rootContainer, "Loops");

			// The list is emptied and refilled rather than replaced, so the caller's reference
			// stays valid; rebinding then makes the grid show the new contents.
			_loopTimes.Clear();
			foreach (var item in importedTimes)
			{
				_loopTimes.Add(item);
			}

			dgv_ReferenceTimes.SetDataSource(
				new BindingList<LoopTimes>(_loopTimes),
				() => new LoopTimes())
			;
		}
		catch (Exception)
		{
			MessageBox.Show("There was an error importing loop times");
		}

	}

	private void btn_Export_Click(object sender, EventArgs e)
	{
		string theFileName = FileHelperFunctionsWinForms.GetSaveFilePath(@"Loops (*.acl)|*.acl", ".acl", "");
		if (theFileName == "")
		{
			return;
		}

		XmlWriterSettings settings = new XmlWriterSettings();
		settings.Indent = true;
		// CloseOutput makes disposing the writer also close the file stream.
		settings.CloseOutput = true;

		using (XmlWriter theWriter = XmlWriter.Create(theFileName, settings))
		{
			// write the doc
			XmlDocument theDoc = new XmlDocument();

			XmlElement rootContainer = theDoc.CreateElement("AdvancedCarStopwatchLoops");

			XMLHelperFunctions.SaveISaveableList(_loopTimes.Cast<ISaveableToXML>().ToList(), rootContainer, "Loops");

			// add the root container
			theDoc.AppendChild(rootContainer);

			// save the document
			theDoc.WriteTo(theWriter);
		}

		// show a message indicating that the data was succesfully exported
		MessageBox.Show("Loops succesfully exported");
	}

	private void btn_Delete_Click(object sender, EventArgs e)
	{
		// A grid with one row or none is left unchanged.
		if (dgv_ReferenceTimes.Rows.Count <= 1)
		{
			return;
		}

		// Each selected cell is reduced to its row, and Distinct gives one prompt per row. ToList
		// takes a snapshot, so removing rows does not disturb the enumeration.
		foreach (DataGridViewRow row in dgv_ReferenceTimes.SelectedCells.Cast<DataGridViewCell>().Select(c => c.OwningRow).Distinct().ToList())
		{
			// The uncommitted new row cannot be removed, so it is skipped.
			if (row.Index >= 0 && !row.IsNewRow)
			{
				DialogResult dr = MessageBox.Show("Are you sure you want to delete the sector", "Confirm delete", MessageBoxButtons.YesNo);
				if (dr == DialogResult.Yes)
				{
					dgv_ReferenceTimes.Rows.Remove(row);
				}
			}
		}
	}

	private void dgv_ReferenceTimes_CellEndEdit(object? sender, DataGridViewCellEventArgs e)
	{
		// Same check as in Close, but here it only warns and the edit is kept.
		_anyDuplicate = _loopTimes.GroupBy(x => x.LoopName)
			.Any(g => g.Count() > 1)
		;

		if (_anyDuplicate)
		{
			MessageBox.Show("Please remove duplicated value");
		}

	}

	private void dgv_ReferenceTimes_CellValidating(object? sender, DataGridViewCellValidatingEventArgs e)
	{
	}
}
