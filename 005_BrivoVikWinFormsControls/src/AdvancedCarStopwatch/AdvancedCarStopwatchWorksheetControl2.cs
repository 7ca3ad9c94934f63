/*
 * Turns UI update messages into what the stopwatch shows. Messages for other cars are dropped.
 * Loop, sector and pit in/out crossings go to HandleSectorsAndLoops, which resolves an alias,
 * updates the large location label and fills the matching table row. Session status and pit light
 * messages only store state, which is shown at the next crossing. UpdateLayout rebuilds the table
 * and `_labelsLookUp` keyed by display name, and ResetAllLabels blanks that stored state and the
 * rows.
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
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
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

namespace BrivoVik.WinFormsControls.AdvancedCarStopwatch;

partial class AdvancedCarStopwatchWorksheetControl : UserControl, IWorksheetControlInternal
{
    /// <summary>
    /// A new value clears all row labels and sets ReinitializationFlag; assigning the same value
    /// does nothing.
    /// </summary>
    public string CarNumber
    {
        get { return _myCarNumber; }
        set
        {
            if (_myCarNumber == value)
            {
                return;
            }

            _myCarNumber = value;
            lbl_CarNumber.Text = CarNumber;

            // The match ignores case, so "sc1" becomes "SC1" and turns the large labels yellow;
            // other values leave the current colour. The value must not be null, because ToUpper
            // is called on it.
            if (CarNumber.ToUpper().Contains("SC"))
            {
                SetBackgroundColor(Color.Yellow);
            }

            ResetAllLabels();
            this.ReinitializationFlag = true;
        }
    }

    /// <summary>
    /// Only stored; it is read at the next sector crossing and does not rebuild the layout.
    /// </summary>
    public bool HideSectors
    {
        get { return _hideSectors; }
        set
        {
            if (value == _hideSectors)
            {
                return;
            }

            _hideSectors = value;
        }
    }

    /// <summary>
    /// Every assignment rebuilds the table, even with the same value, and the new row labels start
    /// empty.
    /// </summary>
    public bool ShowPitEntryStatus
    {
        get => _showPitEntryStatus;
        set
        {
            _showPitEntryStatus = value;
            UpdateLayout();
        }
    }

    public bool ShowPitExitStatus
    {
        get => _showPitExitStatus;
        set
        {
            _showPitExitStatus = value;
            UpdateLayout();
        }
    }

    /// <summary>
    /// Starts with the reference car from the user options until a car number is set or loaded.
    /// </summary>
    string _myCarNumber = WinFormsControlsUserOptions.DefaultReferenceCar; //This field is the underlying field we should always use for CarNumber.

    /// <summary>
    /// Maps a raw loop name to its display name; it is filled only by UpdateLoopDictionary.
    /// </summary>
    private Dictionary<string, string> _loopAliasLookup = new Dictionary<string, string>();
    private List<string> _loopList = new List<string>();
    /// <summary>
    /// Last car status accepted; a repeated status is ignored, so pit in/out is handled once per
    /// change.
    /// </summary>
    private eCarStatus _carStatus = eCarStatus.PreRace;

    private Color _fullBackgroundColor = Color.LightGray;

    // Dictionary to store references to row labels for each loop
    private Dictionary<string, LoopRowLabels> _labelsLookUp = new Dictionary<string, LoopRowLabels>();

    /// <summary>
    /// Labels of one table row; PitEntryLabel and PitExitLabel stay null when their column is
    /// hidden.
    /// </summary>
    private class LoopRowLabels
    {
        public LabelWithAutoSizeText TrackStatusLabel { get; set; }
        public LabelWithAutoSizeText PitEntryLabel { get; set; }
        public LabelWithAutoSizeText PitExitLabel { get; set; }
        public LabelWithAutoSizeText ElapsedLabel { get; set; }
    }

    /// <summary>
    /// Order gives row order; all loops are saved, but only those with Keep set get rows.
    /// </summary>
    private List<LoopTimes> _loops = new List<LoopTimes>();

    #region IUIUpdateControl

    /// <summary>
    /// New per instance, so each worksheet has its own control ID.
    /// </summary>
    private Guid myID = Guid.NewGuid();

    public Guid ControlID
    {
        get { return myID; }
    }

    public DatabaseRequest[] GetDatabaseRequests()
    {
        return null;
    }

    public void PaintControl(SessionStatusUIUpdateMessage sessionStatus, bool flashFlag)
    {
        return;
    }

    public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        switch (anUpdateMessage)
        {
            case SessionStatusUIUpdateMessage sessionStatus:
                // NOTE: This doesn't includer "End Session" (which is when there is no active session)
                if (sessionStatus.TrackStatus != eTrackStatus.EndSession)
                {
                    _currentTrackStatus = sessionStatus.TrackStatus;
                    return;
                }
                break;

            case PitLightChangedUIUpdateMessage pitLightChanged:
                if (pitLightChanged.IsPitEntry)
                {
                    _currentPitEntryStatus = pitLightChanged.PitLightStatus;
                }
                else
                {
                    _currentPitExitStatus = pitLightChanged.PitLightStatus;
                }
                break;

            case ResetUIUpdateMessage:
                ResetAllLabels();
                this.Refresh();
                break;

            case CarUIUpdateMessage carUpdateMessage:
                HandleCarUpdateMessage(carUpdateMessage);
                break;

            case CarStatusUIUpdateMessage carStatusUpdateMessage:
                // Other cars and unchanged statuses are ignored. Only PitIn and PitOut produce a
                // crossing, named "PitIn"/"PitOut", which shows in a row only if a kept loop
                // resolves to that display name.
                if (carStatusUpdateMessage.ItemID != _myCarNumber)
                    return;
                if (carStatusUpdateMessage.CarStatus == _carStatus)
                    return;
                _carStatus = carStatusUpdateMessage.CarStatus;
                if (carStatusUpdateMessage.CarStatus == eCarStatus.PitIn)
                {
                    HandleSectorsAndLoops("PitIn", carStatusUpdateMessage.SessionTime, false, _currentTrackStatus);
                }
                else if (carStatusUpdateMessage.CarStatus == eCarStatus.PitOut)
                {
                    HandleSectorsAndLoops("PitOut", carStatusUpdateMessage.SessionTime, false, _currentTrackStatus);
                }
                break;

            case LoopCrossingUIUpdateMessage loopCrossingUIUpdateMessage:
                if (loopCrossingUIUpdateMessage.ItemID != _myCarNumber)
                    return;
                // Loop crossings carry their own track status, which is used instead of the stored
                // one.
                HandleSectorsAndLoops(loopCrossingUIUpdateMessage.LoopNumber,
                    loopCrossingUIUpdateMessage.LoopCrossingTime, false,
                    loopCrossingUIUpdateMessage.TrackStatus);
                break;

            case SectorUIUpdateMessage sectorUpdateMessage:
                if (sectorUpdateMessage.ItemID != _myCarNumber)
                    return;
                // Sectors pass isSector = true, so HideSectors hides them from the large label
                // while their row is still updated.
                HandleSectorsAndLoops(sectorUpdateMessage.SectorName, sectorUpdateMessage.SectorExitTime, true,
                    sectorUpdateMessage.TrackStatus);
                break;

            case BulkRefreshDataUIUpdateMessage bulkRefreshDataUIUpdateMessage:
                // Only car messages inside the bulk refresh are replayed; other message kinds in
                // it are ignored.
                foreach (var message in bulkRefreshDataUIUpdateMessage.ListOfUIUpdateMessages)
                {
                    if (message is CarUIUpdateMessage carUpdate)
                    {
                        HandleCarUpdateMessage(carUpdate);
                    }
                }
                break;
        }
    }

    /// <summary>
    /// Handle Sectors and Loops
    /// </summary>
    private void HandleSectorsAndLoops(string crossingName, double elapsedTime, bool isSector,
        eTrackStatus trackStatus)
    {
        // Get the display name (alias or original name)
        string displayName = crossingName;
        // An alias is used only when it is non-empty; for example, "L3" with alias "Pit Lane"
        // shows "Pit Lane", and a name not in the dictionary is shown raw.
        if (_loopAliasLookup.ContainsKey(crossingName) && !string.IsNullOrEmpty(_loopAliasLookup[crossingName]))
        {
            displayName = _loopAliasLookup[crossingName];
        }

        // Update the location label unless it's a sector and sectors are hidden
        if (!(HideSectors & isSector))
        {
            // The non-short-circuit & on two bools gives the same result as &&; the label is
            // skipped only for a sector while sectors are hidden.
            lbl_SectorLocation.Text = displayName;
        }

        // Update corresponding row if it exists
        if (_labelsLookUp.ContainsKey(displayName))
        {
            // Get the row labels for this item
            LoopRowLabels rowElements = _labelsLookUp[displayName];
            // The row is found by display name, the same key UpdateLayout used, so a crossing
            // whose alias is not on a kept row updates only the large label.
            rowElements.ElapsedLabel.Text = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(elapsedTime);

            // Update track status with color
            rowElements.TrackStatusLabel.ForeColor = Color.White;

            // Green, same-pace, your-reference and formation-lap all show "Green". Coloured states
            // take a text colour derived from their background, while Green and the default keep
            // the white set just above.
            switch (trackStatus)
            {
                case eTrackStatus.Green:
                case eTrackStatus.SamePaceAsReference:
                case eTrackStatus.YourReference:
                case eTrackStatus.FormationLap:
                    rowElements.TrackStatusLabel.BackColor = Color.Green;
                    rowElements.TrackStatusLabel.Text = "Green";
                    break;
                case eTrackStatus.Yellow:
                    rowElements.TrackStatusLabel.BackColor = WinFormsControlsUserOptions.TrackStatusYellowColour;
                    rowElements.TrackStatusLabel.ForeColor =
                        ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.TrackStatusYellowColour);
                    rowElements.TrackStatusLabel.Text = "Yellow";
                    break;
                case eTrackStatus.FCY:
                    rowElements.TrackStatusLabel.BackColor = WinFormsControlsUserOptions.TrackStatusFCYColour;
                    rowElements.TrackStatusLabel.ForeColor =
                        ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.TrackStatusFCYColour);
                    rowElements.TrackStatusLabel.Text = "FCY";
                    break;
                case eTrackStatus.PrepareForFCY:
                    rowElements.TrackStatusLabel.BackColor =
                        WinFormsControlsUserOptions.TrackStatusPrepareForFCYColour;
                    rowElements.TrackStatusLabel.ForeColor =
                        ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions
                            .TrackStatusPrepareForFCYColour);
                    rowElements.TrackStatusLabel.Text = "Prepare For FCY";
                    break;
                case eTrackStatus.VirtualSafetyCar:
                    rowElements.TrackStatusLabel.BackColor = WinFormsControlsUserOptions.TrackStatusVSCColour;
                    rowElements.TrackStatusLabel.ForeColor =
                        ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.TrackStatusVSCColour);
                    rowElements.TrackStatusLabel.Text = "VSC";
                    break;
                case eTrackStatus.Red:
                    rowElements.TrackStatusLabel.BackColor = Color.Red;
                    rowElements.TrackStatusLabel.ForeColor = ColorFunctionsWinForms.GetTextColor(Color.Red);
                    rowElements.TrackStatusLabel.Text = "Red";
                    break;
                default:
                    rowElements.TrackStatusLabel.BackColor = Color.Transparent;
                    rowElements.TrackStatusLabel.Text = BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(trackStatus);
                    break;
            }

            // Update the pit entry/exit status based on the current pit status events
            if (ShowPitEntryStatus && rowElements.PitEntryLabel != null)
            {
                // Get the current pit entry status from our variable set by PitLightChangedUIUpdateMessage events
                ePitLightStatus currentPitEntryStatus = _currentPitEntryStatus;

                // Update the pit entry label based on our stored pit status
                var entryLabel = rowElements.PitEntryLabel;
                // The entry label shows the stored pit light state when this crossing arrives, not
                // when the light changed.
                entryLabel.ForeColor = Color.White;

                // Display the current pit status as a combination of colors
                var statusParts = new List<string>();
                if (currentPitEntryStatus.HasFlag(ePitLightStatus.Red))
                    statusParts.Add("Red");
                if (currentPitEntryStatus.HasFlag(ePitLightStatus.Green))
                    statusParts.Add("Green");
                if (currentPitEntryStatus.HasFlag(ePitLightStatus.Blue))
                    statusParts.Add("Blue");

                // Flags are joined in Red, Green, Blue order; for example, Red|Blue gives "Red +
                // Blue" on a red background, and None gives empty text on gray.
                entryLabel.Text = statusParts.Count > 0 ? string.Join(" + ", statusParts) : "";

                // Set background color based on the first active light (priority: Red > Green > Blue)
                if (currentPitEntryStatus.HasFlag(ePitLightStatus.Red))
                    entryLabel.BackColor = Color.Red;
                else if (currentPitEntryStatus.HasFlag(ePitLightStatus.Green))
                    entryLabel.BackColor = Color.Green;
                else if (currentPitEntryStatus.HasFlag(ePitLightStatus.Blue))
                    entryLabel.BackColor = Color.Blue;
                else
                    entryLabel.BackColor = Color.Gray;
            }

            if (ShowPitExitStatus && rowElements.PitExitLabel != null)
            {
                // Get the current pit exit status from our variable set by PitLightChangedUIUpdateMessage events
                ePitLightStatus currentPitExitStatus = _currentPitExitStatus;

                // Update the pit exit label based on our stored pit status
                var exitLabel = rowElements.PitExitLabel;
                // Same rules as the entry label, using the stored exit light state.
                exitLabel.ForeColor = Color.White;

                // Display the current pit status as a combination of colors
                var statusParts = new List<string>();
                if (currentPitExitStatus.HasFlag(ePitLightStatus.Red))
                    statusParts.Add("Red");
                if (currentPitExitStatus.HasFlag(ePitLightStatus.Green))
                    statusParts.Add("Green");
                if (currentPitExitStatus.HasFlag(ePitLightStatus.Blue))
                    statusParts.Add("Blue");

                exitLabel.Text = statusParts.Count > 0 ? string.Join(" + ", statusParts) : "";

                // Set background color based on the first active light (priority: Red > Green > Blue)
                if (currentPitExitStatus.HasFlag(ePitLightStatus.Red))
                    exitLabel.BackColor = Color.Red;
                else if (currentPitExitStatus.HasFlag(ePitLightStatus.Green))
                    exitLabel.BackColor = Color.Green;
                else if (currentPitExitStatus.HasFlag(ePitLightStatus.Blue))
                    exitLabel.BackColor = Color.Blue;
                else
                    exitLabel.BackColor = Color.Gray;
            }
        }
    }

    /// <summary>
    /// Handle car update messages for background color
    /// </summary>
    private void HandleCarUpdateMessage(CarUIUpdateMessage aMessage)
    {
        // We should only have one message per car, so if this isn't my car, ignore it.
        if (aMessage.ItemID != CarNumber)
            return;

        // The car colour is kept in `_fullBackgroundColor` and applied to the two large labels
        // only.
        _fullBackgroundColor = aMessage.CarColor;
        this.SetBackgroundColor(_fullBackgroundColor);
    }

    public bool RequiresPaint
    {
        get { return true; }
    }

    public bool RunsInUIThread
    {
        get { return true; }
    }

    public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
    {
        return null;
    }

    #endregion IUIUpdateControl

    #region Layout

    /// <summary>
    /// Update the layout of the control based on current settings
    /// </summary>
    private void UpdateLayout()
    {
        // Clearing the controls and `_labelsLookUp` together keeps the lookup from pointing at
        // labels no longer shown. Row 0 holds the car number in column 0 and the location label
        // spanning the rest.
        TableLayoutPanel1.SuspendLayout();
        TableLayoutPanel1.Controls.Clear();
        _labelsLookUp.Clear();

        // Calculate how many additional columns we need
        int pitColumns = (ShowPitEntryStatus ? 1 : 0) + (ShowPitExitStatus ? 1 : 0);
        // 3 fixed columns (name, track status, elapsed time) + optional pit columns
        int totalColumns = 3 + pitColumns;

        // Update columns count and widths
        TableLayoutPanel1.ColumnCount = totalColumns;
        TableLayoutPanel1.ColumnStyles.Clear();
        for (int i = 0; i < totalColumns; i++)
        {
            TableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f / totalColumns));
        }

        // Setup first row style
        TableLayoutPanel1.RowStyles.Clear();
        // Row 0 is the only percent row, so it takes all height left over by the fixed 25-pixel
        // rows.
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100));

        // Add the car number and sector location labels
        TableLayoutPanel1.Controls.Add(lbl_CarNumber, 0, 0);
        TableLayoutPanel1.Controls.Add(lbl_SectorLocation, 1, 0);
        // Make sector location span remaining columns
        TableLayoutPanel1.SetColumnSpan(lbl_SectorLocation, totalColumns - 1);

        // Setup second row style
        int rowIndex = TableLayoutPanel1.RowStyles.Count;
        // The header goes in row 1, because RowStyles holds only row 0 at this point.
        TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 25));
        List<string> fixedTexts = ["LOOP ALIAS", "TRACK STATUS"];
        if (ShowPitEntryStatus) fixedTexts.Add("PIT ENTRY");
        if (ShowPitExitStatus) fixedTexts.Add("PIT EXIT");
        fixedTexts.Add("ELAPSED TIME");

        AddFixedItemToTableLayout(fixedTexts, rowIndex, false);

        // Then add the loops
        var filteredLoops = _loops.Where(x => x.Keep);
        // Loop rows start at 2, and the index grows only for rows actually added, so skipped blank
        // names leave no gaps.
        int loopRowIndex = TableLayoutPanel1.RowStyles.Count;
        foreach (var item in filteredLoops)
        {
            if (!string.IsNullOrEmpty(item.LoopName))
            {
                TableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 25));
                // Cell order matches the header: alias, track status, optional pit entry, optional
                // pit exit, elapsed time.
                List<string> texts = [item.DisplayName, ""];
                if (ShowPitEntryStatus) texts.Add("");
                if (ShowPitExitStatus) texts.Add("");
                texts.Add("");
                // Keyed by DisplayName, so two kept loops with the same display name share one
                // lookup entry and only the later row is updated.
                AddFixedItemToTableLayout(texts, loopRowIndex, true, item.DisplayName);
                loopRowIndex++;
            }
        }


        // Update row count after all rows are added
        TableLayoutPanel1.RowCount = TableLayoutPanel1.RowStyles.Count;

        // Layout was suspended while cells were added, so one PerformLayout sizes everything at
        // once.
        TableLayoutPanel1.ResumeLayout(false);
        TableLayoutPanel1.PerformLayout();
    }

    /// <summary>
    /// Helper method to add items to the TableLayoutPanel
    /// </summary>
    /// <param name="fixedTexts"></param>
    /// <param name="rowIndex"></param>
    /// <param name="addToLookup"></param>
    /// <param name="lookupKey"></param>
    private void AddFixedItemToTableLayout(List<string> fixedTexts, int rowIndex, bool addToLookup, string lookupKey = null)
    {
        // Text j goes to column j, so the caller's list order sets the column order.
        for (int j = 0; j < fixedTexts.Count; j++)
        {
            var lbl = GetFixedLabel();
            lbl.Text = fixedTexts[j];
            TableLayoutPanel1.Controls.Add(lbl, j, rowIndex);
        }

        // Store references for loop rows (not header)
        if (addToLookup && lookupKey != null)
        {
            // Calculate column indices
            int trackStatusColumnIndex = 1;
            // Pit columns start at 2 and advance only for shown columns; for example, with only
            // exit shown, exit is column 2 and elapsed is column 3 (Count - 1).
            int pitColumnIndex = 2;

            LabelWithAutoSizeText pitEntryLabel = null;
            LabelWithAutoSizeText pitExitLabel = null;

            if (ShowPitEntryStatus)
            {
                pitEntryLabel = TableLayoutPanel1.GetControlFromPosition(pitColumnIndex, rowIndex) as LabelWithAutoSizeText;
                pitColumnIndex++;
            }

            if (ShowPitExitStatus)
            {
                pitExitLabel = TableLayoutPanel1.GetControlFromPosition(pitColumnIndex, rowIndex) as LabelWithAutoSizeText;
                pitColumnIndex++;
            }

            int elapsedTimeColumnIndex = fixedTexts.Count - 1;

            // Get the labels from their known positions
            var trackStatusLabel =
                TableLayoutPanel1.GetControlFromPosition(trackStatusColumnIndex, rowIndex) as
                    LabelWithAutoSizeText;
            var elapsedLabel =
                TableLayoutPanel1.GetControlFromPosition(elapsedTimeColumnIndex, rowIndex) as
                    LabelWithAutoSizeText;

            // A row is registered only if both required labels were found; the pit labels may be
            // null.
            if (trackStatusLabel != null && elapsedLabel != null)
            {
                _labelsLookUp[lookupKey] = new LoopRowLabels
                {
                    TrackStatusLabel = trackStatusLabel,
                    PitEntryLabel = pitEntryLabel,
                    PitExitLabel = pitExitLabel,
                    ElapsedLabel = elapsedLabel
                };
            }
        }
    }

    #endregion Layout

    #region Helpers

    /// <summary>
    /// Clears the location label, the stored statuses and every row, but not the car number label
    /// or its colour. Resetting `_carStatus` to PreRace lets the next pit in/out message through
    /// again.
    /// </summary>
    private void ResetAllLabels()
    {
        lbl_SectorLocation.Text = "";
        _carStatus = eCarStatus.PreRace;
        _currentTrackStatus = eTrackStatus.Inactive;

        // Reset pit status variables
        _currentPitEntryStatus = ePitLightStatus.None;
        _currentPitExitStatus = ePitLightStatus.None;

        // Reset all labels in the lookup dictionary
        foreach (var labels in _labelsLookUp.Values)
        {
            // Reset track status
            labels.TrackStatusLabel.Text = "";
            labels.TrackStatusLabel.ForeColor = Color.White;
            labels.TrackStatusLabel.BackColor = Color.Black;

            // Reset pit entry/exit status
            if (labels.PitEntryLabel != null)
            {
                labels.PitEntryLabel.Text = "";
                labels.PitEntryLabel.ForeColor = Color.White;
                labels.PitEntryLabel.BackColor = Color.Black;
            }

            if (labels.PitExitLabel != null)
            {
                labels.PitExitLabel.Text = "";
                labels.PitExitLabel.ForeColor = Color.White;
                labels.PitExitLabel.BackColor = Color.Black;
            }

            // Reset elapsed time
            labels.ElapsedLabel.Text = "";
            labels.ElapsedLabel.ForeColor = Color.White;
            labels.ElapsedLabel.BackColor = Color.Black;
        }
    }

    // Method to create a new white text label
    private LabelWithAutoSizeText GetFixedLabel()
    {
        // Each cell gets a new 10-point white label; it is passed `this.components` in its
        // constructor.
        return new LabelWithAutoSizeText(this.components)
        {
            AutoSize = true,
            Dock = DockStyle.Fill,
            ForeColor = Color.White,
            Font = new Font("Microsoft Sans Serif", 10),
            Margin = new System.Windows.Forms.Padding(0),
            ReferenceText = "",
            TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        };
    }

    #endregion Helpers

    #region IWorksheetControl
    public bool CloseWorksheet()
    {
        return true;
    }

    public HHRibbonBar[] GetRibbonBars()
    {
        return null;
    }

    public bool RenameAllowed
    {
        get { return true; }
    }

    public bool UseBulkInitialization
    {
        get { return true; }
    }

    /// <summary>
    /// Set to true by the CarNumber setter whenever the car changes.
    /// </summary>
    public bool ReinitializationFlag { get; set; }

    public Icon WorksheetIcon
    {
        get { return null; }
    }

    public Control WorksheetControl
    {
        get { return this; }
    }

    public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
    {
        return
            null; // this is how the worksheet can send broadcast messages out into the stream that the other WorksheetControls are listening to.
    }

    #endregion

    #region IDatabaseMessageGenerator
    public List<IUIDbMessage> GetDatabaseMessages()
    {
        return null; 
    }
    #endregion

    public LabelWithAutoSizeText TimeOfDayLabel { get; set; }

    public bool DuplicateAllowed
    {
        get { return false; }
    }
}
