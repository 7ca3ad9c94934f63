/*
 * Generic base for a scoreboard that connects a bound list of row containers to a scoreboard grid
 * and keeps the two in step. A subclass must call SetListAndDGV before anything else, and may then
 * call SetAppearanceOptions and InitializeFiltering. Most members use the list and grid with no
 * null check. Appearance-model events are routed to grid settings. A filter change re-applies a
 * car/category filter and restores the scroll position. Track messages are stored and used to
 * build the sector lists of the template and every row, including rows added later. A new best
 * time on one row demotes matching bests on the other rows, moving down from overall to stint.
 */
using System;
using System.Linq;
using BrivoVik.Core.Definitions;
using BrivoVik.Core;
using System.Drawing;
using System.Transactions;
using System.Windows.Forms.VisualStyles;
using System.Windows.Forms;
using BrivoVik.WinFormsControls.Filtering;
using System.Xml;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.Enums;
using System.Runtime.CompilerServices;
using DevComponents.DotNetBar.Controls;
using BrivoVik.WinFormsControls.Scoreboards;
using BeldeVel.Core.NETStandard.Logging;
using NLog;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    /// <summary>
    /// T must be identifiable and raise column-changed notifications. The sector-list and
    /// best-degrading features also check at run time whether T implements ISectorListDataContainer
    /// or IDegradeBest, and quietly do nothing when it does not.
    /// </summary>
    public abstract class BaseScoreboardControl<T> : System.ComponentModel.INotifyPropertyChanged
        where T : IIdentifiableDataContainer, INotifyColumnChanged
    {

        /// <summary>
        /// Bound row list. Track and best-degrade code walks its OriginalList, and AddNewItem uses
        /// OriginalList.Count to detect the first row.
        /// </summary>
        private AdvBindingList<T> myList;
        /// <summary>
        /// Grid showing the rows. It is set once in SetListAndDGV; only CopyToClipboard checks it
        /// for null.
        /// </summary>
        private ScoreboardDGV<T> myDGV;
        /// <summary>
        /// Null until SetAppearanceOptions runs; the members that read it outside the event
        /// handlers check for null first.
        /// </summary>
        protected ScoreboardAppearanceViewModel myAppearanceOptions;
        /// <summary>
        /// Null until InitializeFiltering runs; UpdateFilter returns at once while it is null, so
        /// filtering stays off.
        /// </summary>
        private FilterObject myFilterObject;
        /// <summary>
        /// Last track message received. AddNewItem replays it onto each new row's sector list, and
        /// HandleResetUIUpdateMessage clears it.
        /// </summary>
        private TrackUIUpdateMessage myTrackMessage;

        /// <summary>
        /// Factory for blank rows, used to pad the list in AddRequiredAdditionalRowsToDGV.
        /// </summary>
        protected abstract T GetNewDataContainer();


        /// <summary>
        /// Every error logged here passes a fixed identifier string together with a readable
        /// message.
        /// </summary>
        private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        
        public ScoreboardDGV<T> ScoreboardDGV
        {
            get { return myDGV; }
        }

        /// <summary>
        /// Does no setup, so the list and grid stay null until a subclass calls SetListAndDGV.
        /// </summary>
        public BaseScoreboardControl()
        { }

        /// <summary>
        /// Stores both references before ResetBS, because ResetBS calls into the grid; aDGV must
        /// therefore be non-null.
        /// </summary>
        protected void SetListAndDGV(AdvBindingList<T> aList, ScoreboardDGV<T> aDGV)
        {
            myList = aList;
            myDGV = aDGV;

            ResetBS();
        }

        /// <summary>
        /// Detaches the appearance handlers before calling the list's Destructor, so that option
        /// events no longer reach the grid. Requires SetListAndDGV to have run.
        /// </summary>
        public virtual void CloseControl()
        {
            DisposeAppearanceOptions();
            DisposeFiltering();

            myList.Destructor();
        }
        
        /// <summary>
        /// Copies the lap-time-as-speed user setting onto the appearance model. The message is
        /// ignored when no appearance options exist.
        /// </summary>
        public virtual void HandleUserOptionsUIUpdateMessage(BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage message)
        {
            if (myAppearanceOptions != null)
                myAppearanceOptions.LaptimeInSpeed = message.SpeedAsLapTime;
        }

        public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel
        {
            get { return myAppearanceOptions; }
        }

        /// <summary>
        /// Reads the grid's column settings at the moment of the call, so the model always sees the
        /// current columns.
        /// </summary>
        private ColumnOptionsFormParameters GetColumnOptionsFormParameters()
        {
            return myDGV.GetColumnOptionsFormParameters();
        }

        protected void SetAppearanceOptions()
        {
            // The lambda delays the column lookup until the model asks for it, rather than taking
            // a snapshot now.
            myAppearanceOptions = new ScoreboardAppearanceViewModel(() => GetColumnOptionsFormParameters());

            myAppearanceOptions.ChangeBlackBackground += HandleChangeBlackBackground;
            myAppearanceOptions.ChangeLaptimeInSeconds += HandleChangeLaptimeInSeconds;
            myAppearanceOptions.ScoreboardAppearanceOptionsChanged += HandleScoreboardAppearanceOptionsChanged;
            myAppearanceOptions.AutosizeColumns += HandleAutosizeColumns;
            myAppearanceOptions.AutosizeColumnsToggleChanged += HandleAutosizeColumnsToggleChanged;
            myAppearanceOptions.ShowHeaderRowChanged += HandleShowHeaderRowChanged;
            myAppearanceOptions.ShowRowNumberChanged += HandleShowRowNumberChanged;
            myAppearanceOptions.AutosizeRows += HandleAutosizeRows;
            myAppearanceOptions.ChangeDGVFont += UpdateScoreboardFont;
            myAppearanceOptions.HighlightAllRows += HighlightAllRows;
            myAppearanceOptions.UnhighlightAllRows += UnhighlightAllRows;
            myAppearanceOptions.CopyToClipboard += CopyToClipboard;
            myAppearanceOptions.UpdateScoreboardColumns += HandleUpdateScoreboardColumns;

            // Called after all the subscriptions above, so any events the pushed options raise
            // reach the grid handlers.
            myAppearanceOptions.PushOptions();
        }

        /// <summary>
        /// Passes the column options chosen in the model straight to the grid.
        /// </summary>
        private void HandleUpdateScoreboardColumns(object sender, UpdateScoreboardColumnsEventArgs e)
        {
            myDGV.UpdateColumnOptions(e.ColumnOptionsFormParameters);
        }

        /// <summary>
        /// Returns when SetAppearanceOptions was never called. Otherwise it removes the handlers
        /// listed below from the model.
        /// </summary>
        private void DisposeAppearanceOptions()
        {
            if (myAppearanceOptions == null)
                return;

            myAppearanceOptions.ChangeBlackBackground -= HandleChangeBlackBackground;
            myAppearanceOptions.ChangeLaptimeInSeconds -= HandleChangeLaptimeInSeconds;
            myAppearanceOptions.ScoreboardAppearanceOptionsChanged -= HandleScoreboardAppearanceOptionsChanged;
            myAppearanceOptions.AutosizeColumns -= HandleAutosizeColumns;
            myAppearanceOptions.AutosizeColumnsToggleChanged -= HandleAutosizeColumnsToggleChanged;
            myAppearanceOptions.ShowHeaderRowChanged -= HandleShowHeaderRowChanged;
            myAppearanceOptions.ShowRowNumberChanged -= HandleShowRowNumberChanged;
            myAppearanceOptions.AutosizeRows -= HandleAutosizeRows;
            myAppearanceOptions.ChangeDGVFont -= UpdateScoreboardFont;
            myAppearanceOptions.HighlightAllRows -= HighlightAllRows;
            myAppearanceOptions.UnhighlightAllRows -= UnhighlightAllRows;
        }

        private void HandleChangeBlackBackground(bool aBlackBackground)
        {
            myDGV.BlackBackground = aBlackBackground;

        }

        /// <summary>
        /// Takes LaptimeInSpeed from the model itself, not from the event arguments, so the grid
        /// gets the model's current value.
        /// </summary>
        private void HandleScoreboardAppearanceOptionsChanged(object sender, EventArgs e)
        {
            myDGV.IsInSpeed = myAppearanceOptions.LaptimeInSpeed;
        }

        private void HandleChangeLaptimeInSeconds(bool aLaptimeInSeconds)
        {
            myDGV.IsInSeconds = aLaptimeInSeconds;
        }

        private void HandleAutosizeColumns()
        {
            // AllCells sizes every column to the widest content of all its rows. UpdateColumnList
            // then runs on the new widths.
            myDGV.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells);
            myDGV.UpdateColumnList();
        }
        private void HandleAutosizeRows()
        {
            // Rows are sized to all cell contents; the column header height is resized right
            // after.
            myDGV.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells);
            myDGV.AutoResizeColumnHeadersHeight(); // we needed to do this so it doesnt look stuffed. Not too sure why though...
        }

        private void HandleAutosizeColumnsToggleChanged(bool anAutoSizeColumnsToggle)
        {
            // UpdateScoreboardFont reads this flag to decide whether a font change also resizes
            // columns.
            myDGV.AutoSizeColumnsEachRefresh = anAutoSizeColumnsToggle;
        }

        private void HandleShowHeaderRowChanged(bool showHeaderRow)
        {
            myDGV.ColumnHeadersVisible = showHeaderRow;
        }

        private void HandleShowRowNumberChanged(bool showRowNumbers)
        {
            myDGV.ShowRowNumbers = showRowNumbers;
        }

        /// <summary>
        /// Handles Font chnages on the scoreboard. Includes autosizing as it has to fit the potentiall larger cells
        /// </summary>
        /// <param name="aFont">Windows Font</param>
        public void UpdateScoreboardFont(Font aFont)
        {
            // One font is applied to the body, column-header and row-header styles, so sizing
            // below measures all of them alike.
            myDGV.DefaultCellStyle.Font = aFont;
            myDGV.ColumnHeadersDefaultCellStyle.Font = aFont; // same helps with sizing
            myDGV.RowHeadersDefaultCellStyle.Font = aFont; // same helps with sizing

            // Columns are resized only when auto-size-each-refresh is on, so manual widths survive
            // a font change. Rows and header height are always refitted.
            if (myDGV.AutoSizeColumnsEachRefresh)
                myDGV.AutoResizeColumns();

            myDGV.AutoResizeRows();
            myDGV.AutoResizeColumnHeadersHeight();
            
        }

        private void HighlightAllRows()
        {
            myDGV.HighlightAllRows();
        }

        private void UnhighlightAllRows()
        {
            myDGV.UnHighlightAllRows();
        }
        /// <summary>
        /// Renders the grid to a bitmap and puts it on the clipboard. If either step fails, the
        /// error is logged and the method returns without the success alert. The alert shows only
        /// after both steps succeed.
        /// </summary>
        private void CopyToClipboard()
        {
            if (myDGV != null)
            {
                // Sized to ClientSize, so only the visible client area of the grid is captured.
                Bitmap theBitmap = new Bitmap(myDGV.ClientSize.Width, myDGV.ClientSize.Height);
                try
                {
                    myDGV.DrawToBitmap(theBitmap, myDGV.ClientRectangle);
                }
                catch (Exception exc)
                {
                    logger.Error(exc, "{7E958FA9-C0E5-4F9B-9B44-411D17BEF5B1}", @"Error drawing scoreboard to a bitmap");
                    return;
                }
                
                try
                {
                    Clipboard.SetImage(theBitmap);
                }
                catch (Exception e)
                {
                    logger.Error(e, "{7E4BD66A-8A09-4B44-8B3F-538CE5FDE6F0}", @"Error copying scoreboard bitmap to the Clipboard");
                    return;
                }

                DesktopAlert.Show("The scoreboard has been copied to your clipboard", eDesktopAlertColor.Green, eAlertPosition.BottomLeft);
            }
        }

        public FilterObject FilterObject
        {
            get { return myFilterObject; }
        }

        /// <summary>
        /// Creates the filter and routes its FilterChanged event to UpdateFilter, so any change to
        /// the filter re-applies it.
        /// </summary>
        protected void InitializeFiltering()
        {
            myFilterObject = new FilterObject();
            myFilterObject.FilterChanged += UpdateFilter;
        }

        /// <summary>
        /// Convenience overload that runs the event-handler version with this control as the
        /// sender.
        /// </summary>
        public virtual void UpdateFilter()
        {
            UpdateFilter(this, new EventArgs());
        }

        public virtual void UpdateFilter(object sender, EventArgs e)
        {
            if (myFilterObject == null)
                return;

            // Stores the first visible row so the view can be scrolled back to it once the
            // filtered rows are rebound.
            var rowIndex = ScoreboardDGV.FirstDisplayedScrollingRowIndex;
            myDGV.SuspendLayout();

            // Binding is suspended while the filter runs and resumed afterwards, so the grid does
            // not react to each intermediate list change.
            myDGV.BindingSource.SuspendBinding();

            // Car predicate: a row passes when its CarID is in ListOfCars. Category predicate: a
            // row passes when its CategoryID is in ListOfCategories. For example, with ListOfCars
            // {"7","12"}, a row with CarID "12" passes the car test. Each row is cast to
            // IFilterableItem, so a T that lacks it throws InvalidCastException. The class-leader
            // and grade flags are passed on to ApplyDoubleFilter.
            myList.ApplyDoubleFilter((x) => myFilterObject.ListOfCars.Contains(((IFilterableItem)x).CarID),
                (x) => myFilterObject.ListOfCategories.Contains(((IFilterableItem)x).CategoryID), myFilterObject.ShowClassLeaders,
                myFilterObject.ClassesToShowLeader, myFilterObject.ShowPlatinum, myFilterObject.ShowGold,
                myFilterObject.ShowSilver, myFilterObject.ShowBronze, myFilterObject.ShowInCar);

            myDGV.BindingSource.ResumeBinding();

            myDGV.ResumeLayout();


            // Runs once layout and binding are back on, so delta rows and the redraw reflect the
            // filtered set.
            myDGV.RefreshAllDeltaRows();
            myDGV.ForceScoreboardRedraw();

            try
            {
                // Restores only an index still inside the new row count. For example, if row 40
                // was on top and 25 rows remain, the grid keeps its own position. An empty grid
                // reports -1, which is skipped too.
                if (rowIndex >= 0 && rowIndex < this.ScoreboardDGV.RowCount)
                    this.ScoreboardDGV.FirstDisplayedScrollingRowIndex = rowIndex;
            }
            catch (Exception ex)
            {
                //Workaround for some weird ass exception
                logger.Error(ex, "{C126BA6D-F2DC-41FE-BD64-FDBB6C231270}", @"Error updating scoreboard filter");
            }
        }
        
        private void DisposeFiltering()
        {
            
        }

        protected void AddSectorToLapsList(string aSectorName, int aSectorIndex, BrivoVik.Core.Definitions.Enums.eSectorTypes aSectorPriority)
        {

        }

        /// <summary>
        /// Returns unless T carries sector lists. aRow is cast to T, so it must be a row of this
        /// scoreboard. The time is written without replacing the best value.
        /// </summary>
        protected void AddSectorToLapsList_LeaveBest(string aSectorName, int aSectorIndex, int aLapNumber, double aSectorTime, BrivoVik.Core.Definitions.Enums.eSectorTypes aSectorPriority, string aSectorListName, ISectorListDataContainer aRow)
        {
            if (!typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T))) return;

            var theList = aRow.GetSectorList();
            
            UpdateSectorListElement_LeaveBest((T)aRow, aSectorListName, theList, aSectorName, aSectorIndex, aSectorPriority, aSectorTime);
        }

        /// <summary>
        /// Follows the same path as the _LeaveBest overload, writing the time through
        /// UpdateSectorListElement_LeaveBest.
        /// </summary>
        protected void AddSectorToLapsList(string aSectorName, int aSectorIndex, int aLapNumber, double aSectorTime, BrivoVik.Core.Definitions.Enums.eSectorTypes aSectorPriority, string aSectorListName, ISectorListDataContainer aRow)
        {
            if (!typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T))) return;

            var theList = aRow.GetSectorList();

            UpdateSectorListElement_LeaveBest((T)aRow, aSectorListName, theList, aSectorName, aSectorIndex, aSectorPriority, aSectorTime);
        }

        /// <summary>
        /// adds the required byes to the list and dgv to have at least aNumberOfLaps for each container
        /// </summary>
        /// <param name="aList"></param>
        /// <param name="aNumberOfLaps"></param>
        /// <remarks> Calls AddNewItem on each which is very important for notify events</remarks>
        protected void AddRequiredAdditionalRowsToDGV(AdvBindingList<T> aList, int aNumberOfLaps)
        {
            // The loop tests aList but AddNewItem adds to myList, so aList must be myList or the
            // loop never ends. Each pass re-filters and resizes rows. For example, Count 3 and
            // target 5 adds two rows and runs two filter passes; a target at or below Count adds
            // nothing.
            while (aList.Count < aNumberOfLaps)
            {
                T theNewItem = GetNewDataContainer();
                AddNewItem(theNewItem as INotifyColumnChanged);
            }
        }

        protected void AddRequiredAdditionalRowsToDGV(AdvBindingList<T> aList, int aNumberOfLaps, bool anAllowRefresh)
        {
            // Saves the current bulk flag and restores it afterwards instead of clearing it, so an
            // outer bulk import stays in bulk mode.
            bool savedBulkStatus = myDGV.MyIsBulkImport;

            myDGV.MyIsBulkImport = true;

            while (aList.Count < aNumberOfLaps)
            {
                T theNewItem = GetNewDataContainer();
                // false skips the per-row filter and resize; these run once below, and only when
                // anAllowRefresh is set.
                AddNewItem(theNewItem as INotifyColumnChanged, false);
            }

            myDGV.MyIsBulkImport = savedBulkStatus;

            // When anAllowRefresh is false, the caller must refresh the filter and row sizes
            // later.
            if (anAllowRefresh)
            {
                UpdateFilter(this, new EventArgs());
                myDGV.AutoResizeRows();
            }
        }

        /// <summary>
        /// Forces a resetting of the biindingSource
        /// </summary>
        public virtual void ResetBS()
        {
            /*Should be called after ANY list changes code!!!*/
            myDGV.ResetBS();
        }

        /// <summary>
        /// The new preferred way of adding items to the bindnig list...
        /// </summary>
        /// <param name="aNewItem">Reference to the new item</param>
        /// <remarks>Should be called in EVERY instance where a new row is added to the Scoreboards!</remarks>
        public void AddNewItem(INotifyColumnChanged aNewItem)
        {
            AddNewItem(aNewItem, true);
        }

        public void AddNewItem(INotifyColumnChanged aNewItem, bool anAllowUpdate)
        {
            // If a track is known, the new row's sector list gets the track's sectors before the
            // row is bound, so its sector columns match the rows already present.
            if (typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T)) && myTrackMessage != null)
            {
                var theSectorList = ((ISectorListDataContainer)aNewItem).GetSectorList();

                if (theSectorList != null)
                    ApplyTrackMessageToSingleElement(myTrackMessage, theSectorList);
            }

            // Subscribed before the row joins the list, so column changes from then on are passed
            // to the grid through NotifyColumnChanged.
            aNewItem.NotifyColumnChangedEvent += NotifyColumnChanged;
            // Cast to T, so aNewItem must be a T even though it is typed as INotifyColumnChanged.
            myList.Add((T)aNewItem);

            if (anAllowUpdate)
                UpdateFilter(this, new EventArgs());
            
            // A count of 1 after the add means the list was empty, so the binding source is reset
            // for the first row only.
            if (myList.OriginalList.Count == 1)
                ResetBS();

            if (anAllowUpdate) 
                myDGV.AutoResizeRows();
        }

        /// <summary>
        /// Raised only through OnPropertyChanged.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        #region Track
        /// <summary>
        /// Stores the message for later rows, then sets the track length on the grid and refreshes
        /// time values used for speed. For sector-list rows it then rebuilds the template's and
        /// every row's sector list from the track, and finally resets the binding source.
        /// </summary>
        public virtual void HandleTrackUIUpdateMessage(TrackUIUpdateMessage aMessage)
        {
            myTrackMessage = aMessage;

            if (myTrackMessage.TrackDefinition != null)
            {
                myDGV.TrackLength = myTrackMessage.TrackDefinition.TrackLength;
                myDGV.UpdateAllTimeDataTypeItems(myTrackMessage.TrackDefinition.TrackLength, eUpdateTimeDataTypeMode.LengthForSpeedCalculation);
            }

            if (!(typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T))))
                return;

            // The template's list is cleared before it is rebuilt. Row lists rely on the per-type
            // clearing inside ApplyTrackMessageToSingleElement.
            if (myList.TemplateDataContainer != null)
            {
                var theSectorList = ((ISectorListDataContainer)myList.TemplateDataContainer).GetSectorList();

                if (theSectorList != null)
                {
                    theSectorList.Clear();
                    ApplyTrackMessageToSingleElement(aMessage, theSectorList);
                }
            }

            foreach (var item in myList.OriginalList)
            {
                var theSectorList = ((ISectorListDataContainer)item).GetSectorList();

                if (theSectorList != null)
                    ApplyTrackMessageToSingleElement(aMessage, theSectorList);
            }

            // Makes the grid re-read the rebuilt sector lists of all rows.
            myDGV.ResetBS();
        }
        
        /// <summary>
        /// Applies the sector lists of the track to a single element.
        /// </summary>
        /// <param name="aTrackMessage">The message to use (.sector lists)</param>
        /// <param name="aSectorList">The sectorList of the element</param>
        protected virtual void ApplyTrackMessageToSingleElement(TrackUIUpdateMessage aTrackMessage, SectorList2 aSectorList)
        {
            // Only add sectors to the display if the columns are present for them

            foreach (eSectorTypes enumType in (eSectorTypes[])Enum.GetValues(typeof(eSectorTypes)))
                aSectorList.ClearList(enumType);


            // The lists are already cleared at this point, so a message with no track definition
            // leaves every sector list empty.
            if (aTrackMessage.TrackDefinition == null)
                return;

            // Bit mask of the sector types that have columns; the default is AllSectors and a
            // subclass may narrow it. Each test below needs every bit of a flag, so a composite
            // flag needs all of its parts in the mask.
            var theSectorListColumns = GetSectorListColumns();

            // Each on-track sector is added once for each of the six on-track types present in the
            // mask.
            foreach (SectorInfo theSector in aTrackMessage.TrackDefinition.ListOfOnTrackSectors)
            {
                if ((theSectorListColumns & eSectorTypes.OnTrackSector) == eSectorTypes.OnTrackSector)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.OnTrackSector, true);
                if ((theSectorListColumns & eSectorTypes.OnTrackPitFastest) == eSectorTypes.OnTrackPitFastest)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.OnTrackPitFastest, true);
                if ((theSectorListColumns & eSectorTypes.OnTrackPitIn) == eSectorTypes.OnTrackPitIn)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.OnTrackPitIn, true);
                if ((theSectorListColumns & eSectorTypes.OnTrackPitLast) == eSectorTypes.OnTrackPitLast)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.OnTrackPitLast, true);
                if ((theSectorListColumns & eSectorTypes.OnTrackPitOut) == eSectorTypes.OnTrackPitOut)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.OnTrackPitOut, true);
                if ((theSectorListColumns & eSectorTypes.OnTrackPitStop) == eSectorTypes.OnTrackPitStop)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.OnTrackPitStop, true);

            }

            // Non-track sectors use the five non-track types.
            foreach (SectorInfo theSector in aTrackMessage.TrackDefinition.ListOfNonTrackSectors)
            {
                if ((theSectorListColumns & eSectorTypes.NonOnTrackFastest) == eSectorTypes.NonOnTrackFastest)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.NonOnTrackFastest, true);
                if ((theSectorListColumns & eSectorTypes.NonOnTrackLast) == eSectorTypes.NonOnTrackLast)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.NonOnTrackLast, true);
                if ((theSectorListColumns & eSectorTypes.NonOnTrackPitFastest) == eSectorTypes.NonOnTrackPitFastest)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.NonOnTrackPitFastest, true);
                if ((theSectorListColumns & eSectorTypes.NonOnTrackPitLast) == eSectorTypes.NonOnTrackPitLast)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.NonOnTrackPitLast, true);
                if ((theSectorListColumns & eSectorTypes.NonTrackCompleted) == eSectorTypes.NonTrackCompleted)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.NonTrackCompleted, true);

            }
            // Speed sectors and speed traps share the same five types. For example, with mask
            // OnTrackSector|SpeedSector, 3 on-track sectors, 1 speed sector and 2 traps give 3
            // OnTrackSector and 3 SpeedSector entries.
            foreach (SectorInfo theSector in aTrackMessage.TrackDefinition.ListOfSpeedSectors)
            {
                if ((theSectorListColumns & eSectorTypes.NonOnTrackSpeed) == eSectorTypes.NonOnTrackSpeed)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.NonOnTrackSpeed, true);
                if ((theSectorListColumns & eSectorTypes.SpeedSector) == eSectorTypes.SpeedSector)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.SpeedSector, true);
                if ((theSectorListColumns & eSectorTypes.SpeedSectorPitFastest) == eSectorTypes.SpeedSectorPitFastest)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.SpeedSectorPitFastest, true);
                if ((theSectorListColumns & eSectorTypes.SpeedSectorPitLast) == eSectorTypes.SpeedSectorPitLast)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.SpeedSectorPitLast, true);
                if ((theSectorListColumns & eSectorTypes.SpeedTrapSector) == eSectorTypes.SpeedTrapSector)
                    aSectorList.AddNewSector(theSector.SectorName, theSector.SectorIndex, eSectorTypes.SpeedTrapSector, true);

            }

            foreach (SpeedTrapInfo theSpeedTrap in aTrackMessage.TrackDefinition.ListOfSpeedTraps)
            {
                if ((theSectorListColumns & eSectorTypes.NonOnTrackSpeed) == eSectorTypes.NonOnTrackSpeed)
                    aSectorList.AddNewSector(theSpeedTrap.SpeedTrapName, theSpeedTrap.SpeedTrapIndex, eSectorTypes.NonOnTrackSpeed, true);
                if ((theSectorListColumns & eSectorTypes.SpeedSector) == eSectorTypes.SpeedSector)
                    aSectorList.AddNewSector(theSpeedTrap.SpeedTrapName, theSpeedTrap.SpeedTrapIndex, eSectorTypes.SpeedSector, true);
                if ((theSectorListColumns & eSectorTypes.SpeedSectorPitFastest) == eSectorTypes.SpeedSectorPitFastest)
                    aSectorList.AddNewSector(theSpeedTrap.SpeedTrapName, theSpeedTrap.SpeedTrapIndex, eSectorTypes.SpeedSectorPitFastest, true);
                if ((theSectorListColumns & eSectorTypes.SpeedSectorPitLast) == eSectorTypes.SpeedSectorPitLast)
                    aSectorList.AddNewSector(theSpeedTrap.SpeedTrapName, theSpeedTrap.SpeedTrapIndex, eSectorTypes.SpeedSectorPitLast, true);
                if ((theSectorListColumns & eSectorTypes.SpeedTrapSector) == eSectorTypes.SpeedTrapSector)
                    aSectorList.AddNewSector(theSpeedTrap.SpeedTrapName, theSpeedTrap.SpeedTrapIndex, eSectorTypes.SpeedTrapSector, true);
            }

            // Called once, after every sector has been added.
            aSectorList.RefreshList();
        }

        /// <summary>
        /// Subclasses override this to limit which sector types get entries; the base value keeps
        /// all of them.
        /// </summary>
        protected virtual eSectorTypes GetSectorListColumns()
        {
            return eSectorTypes.AllSectors;
        }
        #endregion
        /// <summary>
        /// Every row added through AddNewItem forwards its column-changed event here, which passes
        /// the column name to the grid.
        /// </summary>
        public void NotifyColumnChanged(string aName)
        {
            myDGV.NotifyColumnChanged(aName);
        }

        /// <summary>
        /// The track message is dropped along with the rows, so rows added after a reset get no
        /// stale sectors.
        /// </summary>
        public virtual void HandleResetUIUpdateMessage()
        {
            myList.ResetList();

            myTrackMessage = null;
        }

        /// <summary>
        /// Looks up the slot by sector name, index and type; a negative index means there is no
        /// slot, and the value is dropped. The column name takes the form list name plus index,
        /// e.g. "Times" and 2 give "Times[2]". The best value is left unchanged.
        /// </summary>
        public void UpdateSectorListElement_LeaveBest(T aContainer, string aListName, SectorList2 aList, string aSectorName, int aSectorIndex,
            eSectorTypes aPriority, double aValueToUpdate)
        {
            if (!(typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T))))
                return;

            var theIndex = aList.GetListIndexToAddSectorTime(aSectorName, aSectorIndex, aPriority);

            if (theIndex >= 0)
                UpdateTimeDataTypeValue_LeaveBest(aList[theIndex], aContainer, aListName + "[" + theIndex.ToString() + "]", aValueToUpdate);
        }
        /// <summary>
        /// Same lookup as the _LeaveBest variant, but the normal update path can highlight a new
        /// best.
        /// </summary>
        public void UpdateSectorListElement(T aContainer, string aListName, SectorList2 aList, string aSectorName, int aSectorIndex,
                                            eSectorTypes aPriority, double aValueToUpdate)
        {
            if (!(typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T))))
                return;

            var indexToUpdate = aList.GetListIndexToAddSectorTime(aSectorName, aSectorIndex, aPriority);

            if (indexToUpdate >= 0)
                UpdateTimeDataTypeValue(aList[indexToUpdate], aContainer, aListName + "[" + indexToUpdate.ToString() + "]", aValueToUpdate);
        }
        /// <summary>
        /// Same lookup, but the bestable update also demotes matching bests on other rows, using
        /// the given category, car, driver and stint IDs.
        /// </summary>
        public void UpdateBestableSectorListElement(T aContainer, string aListName, SectorList2 aList, string aSectorName, int aSectorIndex, eSectorTypes aPriority, double aValueToUpdate,
            eBestType aBestType, string aCategoryID, string aCarID, string aDriverID, Guid aStintID)
        {
            if (!(typeof(ISectorListDataContainer).IsAssignableFrom(typeof(T))))
                return;

            var theIndex = aList.GetListIndexToAddSectorTime(aSectorName, aSectorIndex, aPriority);

            if (theIndex >= 0)
                UpdateBestableTimeDataTypeValue(aList[theIndex], aContainer, aListName + "[" + theIndex.ToString() + "]", aValueToUpdate, aBestType,
                                                      aCategoryID, aCarID, aDriverID, aStintID);
        }
        /// <summary>
        /// Best highlighting is allowed by default.
        /// </summary>
        public void UpdateTimeDataTypeValue(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue)
        {
            UpdateTimeDataTypeValue(aTimeDataType, aDataContainer, aPropertyName, aValue, true);
        }
        public void UpdateTimeDataTypeValue(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue, bool allowHighlightBest)
        {
            myDGV.UpdateTimeDataTypeValue(aTimeDataType, aDataContainer, aPropertyName, aValue, allowHighlightBest);
        }

        public void UpdateTimeDataTypeValue_LeaveBest(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue)
        {
            myDGV.UpdateTimeDataTypeValue_LeaveBest(aTimeDataType, aDataContainer, aPropertyName, aValue);
        }


        /// <summary>
        /// Updates this row, then demotes matching bests on all other rows. The row's own ItemID is
        /// passed so the degrade loop skips it.
        /// </summary>
        public void UpdateBestableTimeDataTypeValue(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue,
            eBestType aBestType, string aCategoryID, string aCarID, string aDriverID, Guid aStintID)
        {
            myDGV.UpdateBestableTimeDataTypeValue(aTimeDataType, aDataContainer, aPropertyName, aValue, aBestType);

            DegradeAllBests(aBestType, aCategoryID, aCarID, aDriverID, aStintID, aDataContainer.ItemID, aPropertyName);
        }

        /// <summary>
        /// Sets the best type on this row only; other rows keep their bests.
        /// </summary>
        public void UpdateBestableTimeDataTypeValue_NoDegradeBests(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue,
                                                                   eBestType aBestType)            
        {
            myDGV.UpdateBestableTimeDataTypeValue(aTimeDataType, aDataContainer, aPropertyName, aValue, aBestType);
        }

        /// <summary>
        /// The caller gives category and car equality as fixed flags for every row; driver and
        /// stint are compared per row. Does nothing unless T implements IDegradeBest.
        /// </summary>
        protected void DegradeAllBests(eBestType aBestType, bool anEqualCategory, bool anEqualCar, string aDriverID, Guid aStintID,
            string anItemID, string aColumnName)
        {
            if (!(typeof(IDegradeBest).IsAssignableFrom(typeof(T))))
                return;

            foreach (var item in myList.OriginalList)
            {
                var current = (IDegradeBest)item;

                if (current.ItemID == anItemID) continue;
                
                DegradeAllBests_Inner(aBestType, anEqualCategory, anEqualCar, aDriverID == current.DriverID, 
                    aStintID == current.StintID, aColumnName, current);
            }
        }

        /// <summary>
        /// Compares category, car, driver and stint IDs against each other row. The row with the
        /// given ItemID is skipped.
        /// </summary>
        protected void DegradeAllBests(eBestType aBestType, string aCategoryID, string aCarID, string aDriverID, Guid aStintID,
            string anItemID, string aColumnName)
        {
            if (!typeof(IDegradeBest).IsAssignableFrom(typeof(T))) return;

            foreach (var item in myList.OriginalList)
            {
                var current = (IDegradeBest) item;

                if (current.ItemID == anItemID) continue;

                DegradeAllBests_Inner(aBestType, aCategoryID == current.CategoryID, aCarID == current.CarID, aDriverID == current.DriverID,
                                      aStintID == current.StintID, aColumnName, current);
            }
        }


        /// <summary>
        /// Moves down the best levels while the other row matches. For example, a new
        /// OverallSession best against a row with the same category and car but a different driver
        /// goes to ClassSession, then CarSession, and demotes that row to DriverSession. A
        /// different category demotes to ClassSession. Best types not listed here change nothing.
        /// </summary>
        private void DegradeAllBests_Inner(eBestType aBestType, bool anEqualCategory, bool anEqualCar, bool anEqualDriver, bool anEqualStint, 
            string aColumnName, IDegradeBest anObject)
        {
            if (!typeof (IDegradeBest).IsAssignableFrom(typeof (T)))
                return;

            switch (aBestType)
            {
                case eBestType.OverallSession:
                    if (anEqualCategory)
                    {
                        DegradeAllBests_Inner(eBestType.ClassSession, anEqualCategory, anEqualCar, anEqualDriver, anEqualStint,
                            aColumnName, anObject);
                        return;
                    }
                    
                    DegradeSingleBest(aColumnName, (T)anObject, eBestType.ClassSession);
                    break;

                // A class best affects only rows in the same category; a car best only rows with
                // the same car.
                case eBestType.ClassSession:
                    if (!anEqualCategory)
                        return;
                    
                    if (anEqualCar)
                    {
                        DegradeAllBests_Inner(eBestType.CarSession, anEqualCategory, anEqualCar, anEqualDriver, anEqualStint,
                            aColumnName, anObject);
                        return;
                    }

                    DegradeSingleBest(aColumnName, (T)anObject, eBestType.CarSession);
                    break;

                case eBestType.CarSession:
                    if (!anEqualCar)
                        return;
                    
                    if (anEqualDriver)
                    {
                        DegradeAllBests_Inner(eBestType.DriverSession, anEqualCategory, anEqualCar, anEqualDriver, anEqualStint,
                            aColumnName, anObject);
                        return;
                    }

                    DegradeSingleBest(aColumnName, (T)anObject, eBestType.DriverSession);
                    break;


                // Same driver and same stint demotes to Stint; the same driver in another stint
                // demotes to DriverStint.
                case eBestType.DriverSession:

                    if (!anEqualDriver)
                        return;

                    if (anEqualStint)
                    {
                        DegradeSingleBest(aColumnName, (T)anObject, eBestType.Stint);
                    }
                    else
                    {
                        DegradeSingleBest(aColumnName, (T)anObject, eBestType.DriverStint);
                    }
                    break;

                case eBestType.DriverStint:
                    if (!anEqualStint)
                        return;

                    DegradeSingleBest(aColumnName, (T)anObject, eBestType.Stint);
                    break;
            }
        }

        /// <summary>
        /// Finds the time value for the column on that row; a column the grid cannot resolve leaves
        /// the row unchanged.
        /// </summary>
        private void DegradeSingleBest(string aColumnName, T anObject, eBestType aBestType)
        {
            var timeDataTypeToDegrade = myDGV.GetTimeDataTypeVariable(aColumnName, anObject);

            if (timeDataTypeToDegrade != null)
                timeDataTypeToDegrade.DegradeBestType(aBestType);
        }

        /// <summary>
        /// Looks up the slot with sector index -1. The sector is marked current, and its column
        /// "ListName[i]" is notified, only when a slot exists.
        /// </summary>
        public void SetCurrentForSector(SectorList2 aList, string aListName, string aSectorName,
                                        eSectorTypes aSectorPriority)
        {
            var theIndex = aList.GetListIndexToAddSectorTime(aSectorName, -1, aSectorPriority);

            if (theIndex >= 0)
            {
                aList.SetCurrentForSector(aSectorName, aSectorPriority);
                NotifyColumnChanged(aListName + "[" + theIndex.ToString() + "]");
            }
        }

        /// <summary>
        /// Loads the grid first. The appearance options are then loaded and pushed so the handlers
        /// apply them, and the filter is loaded last and re-applied.
        /// </summary>
        public virtual void LoadFromXML(XmlElement parentXMLElement)
        {
            myDGV.LoadFromXML(parentXMLElement);

            if (myAppearanceOptions != null)
            {
                myAppearanceOptions.LoadFromXML(parentXMLElement);
                myAppearanceOptions.PushOptions();
            }

            if (myFilterObject != null)
            {
                myFilterObject.LoadXML(parentXMLElement);
                UpdateFilter(this, new EventArgs());
            }
        }

        /// <summary>
        /// Writes the grid, appearance and filter settings into the same parent element, in the
        /// order LoadFromXML reads them.
        /// </summary>
        public virtual void SaveToXML(XmlElement parentXMLElement)
        {
            myDGV.SaveToXML(parentXMLElement);

            if (myAppearanceOptions != null)
                myAppearanceOptions.SaveToXML(parentXMLElement);

            if (myFilterObject != null)
                myFilterObject.SaveXML(parentXMLElement);
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name; an explicit null raises nothing.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string aPropertyName = null)
        {
            if (aPropertyName != null)
                PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(aPropertyName));
        }


    }
}
