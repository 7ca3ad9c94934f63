/*
 * Shows one car's number and its latest crossing location in large labels, above a table with one
 * row per kept loop, and saves or restores those settings as XML. Three ribbon items are two-way
 * bound to the CarNumber, HideSectors and ShowPitEntryStatus/ShowPitExitStatus properties, and
 * their setters do the real work. `_loops` holds the shared loop list and `_loopAliasLookup` is
 * derived from it. Whenever the list changes, UpdateLoopDictionary has to run before UpdateLayout,
 * because crossings are resolved to display names through the dictionary and rows are keyed by
 * those names.
 */
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms;
using BeldeVel.Core.WinForms.Controls;
using BeldeVel.Core.WinForms.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Workbook;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch;

public partial class AdvancedCarStopwatchWorksheetControl : UserControl, IWorksheetControlInternal, IUIUpdateControl
{
    /// <summary>
    /// Last track status from a session status message; pit in/out crossings use it, since their
    /// messages carry no track status.
    /// </summary>
    private BrivoVik.Core.Definitions.Enums.eTrackStatus _currentTrackStatus;
    /// <summary>
    /// Pit entry and exit light states are overwritten by each pit light message and only read when
    /// a loop row is next updated.
    /// </summary>
    private BrivoVik.Core.Definitions.Enums.ePitLightStatus _currentPitEntryStatus;
    private BrivoVik.Core.Definitions.Enums.ePitLightStatus _currentPitExitStatus;
    private bool _hideSectors;
    private bool _showPitEntryStatus;
    private bool _showPitExitStatus;

    public AdvancedCarStopwatchWorksheetControl()
    {
        this.InitializeComponent();

        this.Dock = DockStyle.Fill;

        // OnPropertyChanged writes every edit in the text box straight into CarNumber, so each
        // keystroke that changes the text also resets the labels.
        this.tb_CarNumber.DataBindings.Add("Text", this, "CarNumber", true, DataSourceUpdateMode.OnPropertyChanged);

        this.cb_HideSectors.DataBindings.Add( "CheckedBindable", this, "HideSectors", true, DataSourceUpdateMode.OnPropertyChanged );
        this.cb_ShowPitEntryStatus.DataBindings.Add("CheckedBindable", this, "ShowPitEntryStatus", true, DataSourceUpdateMode.OnPropertyChanged);
        this.cb_ShowPitExitStatus.DataBindings.Add("CheckedBindable", this, "ShowPitExitStatus", true, DataSourceUpdateMode.OnPropertyChanged);

        RibbonBar2.Visible = true;
        // These three styles together give double-buffered, fully owner-drawn painting, which
        // avoids flicker while the large labels change.
        SetStyle(ControlStyles.AllPaintingInWmPaint, true);
        SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
        SetStyle(ControlStyles.UserPaint, true);
        lbl_CarNumber.Text = CarNumber;
        this.Name = "Advanced Car StopWatch";

        // At construction `_loops` is empty, so only the car/location row and the header row are
        // built.
        UpdateLayout();
    }

    public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
    public event WorksheetNameChangedEventHandler WorksheetNameChanged;
    public event AddNewWorksheetEventHandler AddNewWorksheet;

    public IProjectObject GetWorksheetProjectControl()
    {
        return null;
    }

    public bool IsAddedToProject
    {
        get { return false; }
        set {  }
    }

    /// <summary>
    /// Only the two large labels take the car colour; the table labels keep their own colours, and
    /// each text colour is derived from the background passed in.
    /// </summary>
    public void SetBackgroundColor(Color aColor)
    {
        lbl_CarNumber.BackColor = aColor;
        lbl_CarNumber.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor);

        lbl_SectorLocation.BackColor = aColor;
        lbl_SectorLocation.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor);
    }

    public string WorksheetName
    {
        get { return this.Name; }
        set
        {
            // The event fires only on a real change, so assigning the current name is silent.
            if (value != this.Name)
            {
                this.Name = value;
                this.WorksheetNameChanged?.Invoke(this, value);
            }
        }
    }

    public RibbonBar[] GetRibbonBar()
    {
        return [RibbonBar2];
    }

    public bool CanBeSavedInLayout
    {
        get { return true; }
    }


    /// <summary>
    /// Booleans are written with ToString ("True"/"False"), which Boolean.Parse in LoadFromXML
    /// reads back; the loops go under their own child element.
    /// </summary>
    public void SaveToXML(XmlElement element)
    {
        XMLHelperFunctions.WriteToXML("CarID", CarNumber, element);
        XMLHelperFunctions.WriteToXML("HideSectors", HideSectors.ToString(), element);
        XMLHelperFunctions.WriteToXML("ShowPitEntryStatus", ShowPitEntryStatus.ToString(), element);
        XMLHelperFunctions.WriteToXML("ShowPitExitStatus", ShowPitExitStatus.ToString(), element);

        var loopsElement = element.OwnerDocument.CreateElement("AdvancedCarStopwatchLoops");
        XMLHelperFunctions.SaveISaveableList(_loops.Cast<ISaveableToXML>().ToList(), loopsElement, "Loops");
        element.AppendChild(loopsElement);
    }

    public void LoadFromXML(XmlElement element)
    {
        // Every child node must be an element, because the foreach casts each one to XmlElement;
        // names it does not recognise are skipped.
        foreach (XmlElement innerElement in element.ChildNodes)
        {
            switch (innerElement.Name)
            {
                case "CarID":
                    // Going through the setter clears the row labels and sets
                    // ReinitializationFlag, just as a typed change would.
                    CarNumber = innerElement.InnerText;
                    break;
                case "HideSectors":
                    // Boolean.Parse throws on any text other than true/false in any letter case.
                    HideSectors = Boolean.Parse(innerElement.InnerText);
                    break;
                case "ShowPitEntryStatus":
                    ShowPitEntryStatus = Boolean.Parse(innerElement.InnerText);
                    break;
                case "ShowPitExitStatus":
                    ShowPitExitStatus = Boolean.Parse(innerElement.InnerText);
                    break;
                // Loops are read into a temporary list and then copied into `_loops`, and the
                // alias dictionary is rebuilt before the final layout.
                case "AdvancedCarStopwatchLoops":
                    var loops = new List<LoopTimes>();
                    XMLHelperFunctions.LoadISaveableList(loops, innerElement, "Loops");
                    _loops.Clear();
                    foreach (var loopTimes in loops)
                    {
                        _loops.Add(loopTimes);
                    }

                    UpdateLoopDictionary();
                    break;
            }
        }

        // The layout is rebuilt once more after all settings are read, so the row set reflects the
        // loaded loops.
        this.UpdateLayout();
    }

    private void HandleEditLoopTimes(object sender, EventArgs e)
    {
        // Each loop is copied (name, alias, keep) so the dialog edits copies; if it is cancelled,
        // `_loops` is unchanged.
        var frm = new AdvancedCarStopwatchEditLoopTimesForm(_loops.Select(x => new LoopTimes(x.LoopName, x.LoopAlias, x.Keep)).ToList(), false);
        if (frm.ShowDialog() == DialogResult.OK)
        {
            // Rows with a blank loop name are dropped, and the list reference is replaced with a
            // new list.
            this._loops = frm.LoopTimes.Where(x => !string.IsNullOrEmpty(x.LoopName)).ToList();
            UpdateLoopDictionary();
            this.UpdateLayout();
        }
    }

    /// <summary>
    /// Maps each non-empty LoopName to its DisplayName, and a repeated LoopName keeps the last one.
    /// An empty list leaves the dictionary cleared.
    /// </summary>
    private void UpdateLoopDictionary()
    {
        _loopAliasLookup.Clear();

        if (_loops.Count == 0)
            return;

        foreach (var loop in _loops)
        {
            if (!string.IsNullOrEmpty(loop.LoopName))
            {
                _loopAliasLookup[loop.LoopName] = loop.DisplayName;
            }
        }
    }
}
