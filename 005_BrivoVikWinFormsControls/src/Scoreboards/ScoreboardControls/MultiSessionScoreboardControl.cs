/*
 * A WinForms scoreboard that shows each car's best lap across several selected sessions, with one
 * time column per session and a combined best. Live UI update messages are dispatched by type.
 * Session status messages record the active session and add it to the selection. Best-lap messages
 * write into each row's BestLapTimeDictionary. A reset, or a new selection from the dialog,
 * reloads the best laps of every selected session from the database.
 * UpdateRowBestLapTimeInformation turns each row's dictionary into the displayed best time, the
 * THIS/OTHER marker and the per-session columns, using the shared _selectedSessions list and
 * _activeSessionID.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Scoreboards.AdditionalForms;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;

public class MultiSessionScoreboardControl : BaseScoreboardControl<MultiSessionScoreboardDataContainer>
{
    #region Properties
    private eMultiSessionResultMode mMultiSessionResultMode;
    public eMultiSessionResultMode MultiSessionResultMode
    {
        get
        {
            return mMultiSessionResultMode;
        }

        set
        {
            if (mMultiSessionResultMode == value)
            {
                return;
            }

            mMultiSessionResultMode = value;
            OnPropertyChanged(nameof(MultiSessionResultMode));
        }
    }

    private bool bestIsAverageOfAllSelectedSessions;

    public bool BestIsAverageOfAllSelectedSessions
    {
        get
        {
            return bestIsAverageOfAllSelectedSessions;
        }
        set
        {
            if (bestIsAverageOfAllSelectedSessions == value)
            {
                return;
            }

            bestIsAverageOfAllSelectedSessions = value;
            OnPropertyChanged(nameof(BestIsAverageOfAllSelectedSessions));
            // The displayed best depends on this flag, so every row is recomputed as soon as it
            // changes.
            RefreshSCalculation();
        }
    }
    #endregion

    #region Fields
    private AdvBindingList<MultiSessionScoreboardDataContainer> myList;
    private ScoreboardDGV<MultiSessionScoreboardDataContainer> myDGV;
    private UICarManager<MultiSessionScoreboardDataContainer> myUICarManager;
    /// <summary>
    /// The order of this list is the column order: index i here fills BestLapTimes[i] on every row.
    /// The active session is appended the first time its status message arrives.
    /// </summary>
    private List<Guid> _selectedSessions = new List<Guid>();
    /// <summary>
    /// Stays Guid.Empty until a status message carries a non-empty session ID.
    /// </summary>
    private Guid _activeSessionID = Guid.Empty;
    private string _activeSessionName = string.Empty;
    #endregion
    #region Constructors

    public MultiSessionScoreboardControl()
    {
        // The sorter and the "BestLapTime" property name give the list its initial ordering.
        myList = new AdvBindingList<MultiSessionScoreboardDataContainer>(new DefaultScoreboardSorter(System.ComponentModel.ListSortDirection.Ascending),
            "BestLapTime",
            new MultiSessionScoreboardDataContainer("", Color.White, ""));

        // The car manager works on the same OriginalList as the binding list. The lambda builds a
        // row from a car message's ID, colour and category.
        myUICarManager = new UICarManager<MultiSessionScoreboardDataContainer>(Color.White, myList.OriginalList, x => new MultiSessionScoreboardDataContainer(x.ItemID, x.CarColor, x.CategoryString));
        // Row category colours are looked up through the car manager, so SetCategoryColour calls
        // change how rows are painted.
        myDGV = new ScoreboardDGV<MultiSessionScoreboardDataContainer>(myList, @"\g", (x) => myUICarManager.GetCategoryColour(x), true, true, false);

        // The list and grid must be handed to the base class before appearance options and
        // filtering are set up.
        SetListAndDGV(myList, myDGV);

        SetAppearanceOptions();
        InitializeFiltering();
    }

    #endregion Constructors
    #region

    protected override MultiSessionScoreboardDataContainer GetNewDataContainer()
    {
        return null;
    }

    protected override eSectorTypes GetSectorListColumns()
    {
        return eSectorTypes.NoSectors;
    }
    #endregion
    #region IUIUpdateMessage Handling
    /// <summary>
    /// anAllowRefresh is forwarded only to the car handler. Every branch returns after its handler,
    /// so each message is handled once.
    /// </summary>
    public void HandleUIUpdateMessage(IUIUpdateMessage anUpdateMessage, bool anAllowRefresh)
    {
        if (anUpdateMessage is SessionStatusUIUpdateMessage ssMsg)
        {
            Guid sessionID = ssMsg.SessionID;
            // A status message with an empty session ID leaves the active session and the
            // selection unchanged.
            if (sessionID != Guid.Empty)
            {
                _activeSessionID = sessionID;
                _activeSessionName = ssMsg.UserAppliedSessionName;
                if (!_selectedSessions.Contains(sessionID))
                {
                    _selectedSessions.Add(sessionID);
                }
            }
            return;
        }
        if (anUpdateMessage is CarUIUpdateMessage)
        {
            HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage, anAllowRefresh);
            return;
        }
        if (anUpdateMessage is TrackUIUpdateMessage)
        {
            HandleTrackUIUpdateMessage((TrackUIUpdateMessage)anUpdateMessage);
            return;
        }
        if (anUpdateMessage is PositionUIUpdateMessage)
        {
            // Position messages have no effect here; the board is not ordered by race position.
            return;
        }
        if (anUpdateMessage is CategoryUIUpdateMessage)
        {
            HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)anUpdateMessage);
            return;
        }
        if (anUpdateMessage is ResetUIUpdateMessage)
        {
            HandleResetUIUpdateMessage();
            return;
        }
        if (anUpdateMessage is UserOptionsUIUpdateMessage)
        {
            HandleOptionsUIMessage((UserOptionsUIUpdateMessage)anUpdateMessage);
            return;
        }
        if (anUpdateMessage is BestLapUIUpdateMessage bestLapMsg)
        {
            HandleBestLapUIUpdateMessage(bestLapMsg);
        }
    }

    /// <summary>
    /// A bulk message replays each inner message with anAllowRefresh false, then resizes rows and
    /// resets the binding source once instead of per message.
    /// </summary>
    public void HandleUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
    {
        if (anUpdateMessage is BulkRefreshDataUIUpdateMessage)
        {
            var msg = anUpdateMessage as BulkRefreshDataUIUpdateMessage;
            foreach (IUIUpdateMessage tmpMessage in msg.ListOfUIUpdateMessages)
            {

                HandleUIUpdateMessage(tmpMessage, false);
            }
            myDGV.AutoResizeRows();
            ResetBS();
        }
        else
        {
            HandleUIUpdateMessage(anUpdateMessage, true);
        }
    }


    public void HandleCarUIUpdateMessage (CarUIUpdateMessage aMessage, bool anAllowRefresh)
    {
        var changed = myUICarManager.HandleCarUIUpdateMessage(aMessage) != eCarMessageResult.NoChange;

        // The category is copied only when the car manager reports a change and the category
        // string is not that literal marker value. The row is updated only if its CategoryID
        // differs.
        if (changed && aMessage.CategoryString != "%^&*&^%")
        {
            MultiSessionScoreboardDataContainer tmpRow = myUICarManager.GetCarByID(aMessage.ItemID);
            if (tmpRow != null)
            {
                if (tmpRow.CategoryID != aMessage.CategoryString)
                {
                    tmpRow.Category = aMessage.CategoryString;
                }
            }

        }
    }

    public void HandleCategoryUIUpdateMessage (CategoryUIUpdateMessage message)
    {
        myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour);
    }

    public void HandleOptionsUIMessage (UserOptionsUIUpdateMessage anOptionsUIMessage)
    {
        myDGV.HandleOptionsUIMessage(anOptionsUIMessage);
        HandleUserOptionsUIUpdateMessage(anOptionsUIMessage);
    }

    /// <summary>
    /// The order matters: base reset, then the car manager is cleared, then the database reload
    /// recreates rows for all selected sessions.
    /// </summary>
    public override void HandleResetUIUpdateMessage()
    {
        base.HandleResetUIUpdateMessage();
        myUICarManager.Reset();
        UpdateOtherSessionsFromDatabase();
    }


    private void HandleBestLapUIUpdateMessage(BestLapUIUpdateMessage bestLapMsg)
    {
        // Only best types ordered at or after BestCurrentSessionLap in the enum are handled;
        // earlier values are ignored.
        if (bestLapMsg.BestType >= eBestType.BestCurrentSessionLap)
        {
            var row = myUICarManager.GetCarByID(bestLapMsg.CarID);
            if (row == null)
            {
                return;
            }
            // The this-session column is updated whether or not the active session is selected.
            UpdateTimeDataTypeValue(row.BestLapTimeThisSession, row, nameof(row.BestLapTimeThisSession), bestLapMsg.LapTime);
            row.BestLapTimeThisSession.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds);
            // The lap is stored twice: under the active session when it is selected, and under
            // Guid.Empty as a live mirror. Both keys are overwritten on every message, so only the
            // newest lap reported is kept.
            if (_selectedSessions.Contains(_activeSessionID))
            {
                row.BestLapTimeDictionary[_activeSessionID] = bestLapMsg.LapTime;
            }
            row.BestLapTimeDictionary[Guid.Empty] = bestLapMsg.LapTime;

            // The combined best and the per-session columns are rebuilt from the dictionary just
            // written.
            UpdateRowBestLapTimeInformation(row);
        }
    }
    #endregion
    #region Other
    public void UpdateSessionSelection()
    {
        // The form receives a copy of the selection, so cancelling leaves _selectedSessions
        // untouched.
        var frm = new SelectSessionsForMultiSessionScoreboardForm(_selectedSessions.ToList());
        
        if (frm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        {
            _selectedSessions.Clear();
            // On OK the selection is replaced completely by the form's result, which is given the
            // active session's ID and name.
            _selectedSessions.AddRange(frm.GetAllSelectedSessions(_activeSessionID, _activeSessionName));
            UpdateOtherSessionsFromDatabase();
        }
        
    }

    private void UpdateOtherSessionsFromDatabase ()
    {
        // Maps session ID to car ID to that car's best valid lap in that session.
        Dictionary<Guid, Dictionary<string, double>> sessionCarTimes = new();
        using (var db = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.PC))
        {
            foreach (Guid session in _selectedSessions)
            {
                foreach (var car in db.CompetitorTables.Where(x => x.SessionID == session.ToString()))
                {
                    // Valid laps exclude in-laps, out-laps, lap 1, zero or negative times,
                    // double.MaxValue and laps flagged for track limits. A null InLap or OutLap
                    // counts as not set.
                    var laps = db.LapTables.Where(x => x.CarID == car.ID
                    && x.SessionID == session.ToString()
                    && (x.InLap.HasValue == false || x.InLap.Value == false)
                    && (x.OutLap.HasValue == false || x.OutLap.Value == false)
                    && x.LapNumber > 1
                    && x.Laptime > 0
                    && x.Laptime != Double.MaxValue
                    && x.TrackLimits == false
                    );
                    // A car gets an entry only if it has at least one valid lap. A session with no
                    // valid laps at all gets no key.
                    if (laps.Count() > 0)
                    {
                        double best = laps.Min(x => x.Laptime);

                        if (!sessionCarTimes.ContainsKey(session))
                        {
                            sessionCarTimes.Add(session, new Dictionary<string, double>());
                        }

                        if (!sessionCarTimes[session].ContainsKey(car.ID))
                        {
                            sessionCarTimes[session].Add(car.ID, double.MaxValue);
                        }

                        // For example, valid laps of 91.4, 90.8 and 92.0 store 90.8 for that car
                        // in that session.
                        sessionCarTimes[session][car.ID] = best;
                    }
                }
            }
        }

        foreach (var otherSessions in sessionCarTimes)
        {
            foreach (var time in otherSessions.Value)
            {
                // A car found in the database but not yet on the board is created with a white
                // colour and category "Unknown", added to the list and registered with the car
                // manager.
                var row = myUICarManager.GetCarByID(time.Key);
                if (row == null)
                {
                    row = new MultiSessionScoreboardDataContainer(time.Key, Color.White, "Unknown");
                    AddNewItem(row);
                    myUICarManager.RegisterExistingCar(row);
                }

                if (!row.BestLapTimeDictionary.ContainsKey(otherSessions.Key))
                {
                    row.BestLapTimeDictionary.Add(otherSessions.Key, double.MaxValue);
                }

                row.BestLapTimeDictionary[otherSessions.Key] = time.Value;
            }
        }

        // Any key not present in sessionCarTimes is then pruned from each row. This covers
        // deselected sessions and sessions without valid laps. It also covers the Guid.Empty live
        // entry, unless Guid.Empty is itself a selected session.
        List<Guid> toBeRemoved = new List<Guid>();
        foreach (var row in myList.OriginalList)
        {
            toBeRemoved = new List<Guid>();
            foreach (var item in row.BestLapTimeDictionary)
            {
                if (!sessionCarTimes.ContainsKey(item.Key))
                {
                    toBeRemoved.Add(item.Key);
                }
            }

            foreach (var sessionId in toBeRemoved)
            {
                row.BestLapTimeDictionary.Remove(sessionId);
            }

            // Every row is recomputed, including rows whose dictionary is now empty; those end up
            // with double.MaxValue as their best.
            UpdateRowBestLapTimeInformation(row);
        }
    }

    /// <summary>
    /// Recomputes every row with the current mode and selection.
    /// </summary>
    private void RefreshSCalculation()
    {
        foreach (var row in myList.OriginalList)
        {
            UpdateRowBestLapTimeInformation(row);
        }
    }

    /// <summary>
    /// Hides the base method of the same name with this multi-session version.
    /// </summary>
    private new void UpdateRowBestLapTimeInformation (MultiSessionScoreboardDataContainer aRow)
    {
        // The Guid.Empty live mirror is excluded, so a live lap counts toward the combined best
        // only through the active session's key.
        var nonZeroBestTimes = aRow.BestLapTimeDictionary.Where(x => x.Key != Guid.Empty);

        if (BestIsAverageOfAllSelectedSessions)
        {
            double bestTime;
            // Average mode: one session uses its value directly, several are averaged (90.0 and
            // 92.0 give 91.0), and none gives double.MaxValue. BestSession is cleared here, and
            // IsBestFromCurrentSession is left as it was.
            if (nonZeroBestTimes.Count() == 1)
            {
                bestTime = nonZeroBestTimes.Select(x => x.Value).First();
            }
            else if (nonZeroBestTimes.Count() > 0)
            {
                bestTime = nonZeroBestTimes.Where(x => x.Key != Guid.Empty).Average(x => x.Value);
            }
            else
            {
                bestTime = double.MaxValue;
            }
            UpdateTimeDataTypeValue(aRow.BestLapTime, aRow, nameof(aRow.BestLapTime), bestTime);
            aRow.BestLapTime.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds);

            aRow.BestSession = "";
        }
        else
        {
            if (nonZeroBestTimes.Count() > 0)
            {
                // Minimum mode: for {A: 91.2, B: 90.5} with A active, B's 90.5 wins and
                // BestSession becomes "OTHER".
                var best = nonZeroBestTimes.MinBy(x => x.Value);
                aRow.IsBestFromCurrentSession = best.Key == Guid.Empty || best.Key == _activeSessionID;
                UpdateTimeDataTypeValue(aRow.BestLapTime, aRow, nameof(aRow.BestLapTime), best.Value);
                aRow.BestLapTime.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds);
                aRow.BestSession = aRow.IsBestFromCurrentSession ? "THIS" : "OTHER";
            }
            else
            {
                aRow.IsBestFromCurrentSession = false;
                UpdateTimeDataTypeValue(aRow.BestLapTime, aRow, nameof(aRow.BestLapTime), double.MaxValue);
                aRow.BestLapTime.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds);
                aRow.BestSession = "";
            }
        }

        bool updated = false;
        // The column list is rebuilt only when its size differs from the selection count. Clearing
        // it first lets Capacity be set to exactly that count.
        if (_selectedSessions.Count() != aRow.BestLapTimes.Count)
        {
            aRow.BestLapTimes.Clear();
            aRow.BestLapTimes.Capacity = _selectedSessions.Count();
            updated = true;
        }

        // Fills the list with new TimeDataType columns until it reaches Capacity, each set to the
        // current seconds display option.
        while (aRow.BestLapTimes.Count < aRow.BestLapTimes.Capacity)
        {
            aRow.BestLapTimes.Add(new TimeDataType("", false, true, true, true, "0.000", RefDisplayMode.Value));
            aRow.BestLapTimes.Last().SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds);
        }

        // Columns follow selection order. A session with no dictionary entry leaves its column
        // untouched.
        for (int i = 0; i < _selectedSessions.Count; i++)
        {
            if (aRow.BestLapTimeDictionary.ContainsKey(_selectedSessions[i]))
            {
                aRow.BestLapTimes[i].SetValue(aRow.BestLapTimeDictionary[_selectedSessions[i]]);
            }
        }

        // The binding source is reset only when the column count changed, because only then does
        // the grid's column layout need rebuilding.
        if (updated)
        {
            ResetBS();
        }
    }

    #endregion Other
}
