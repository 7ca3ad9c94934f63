/*
 * Shows best sector and lap results as a row of side-by-side grid columns, one
 * BestSectorScoreboardControl per lap-time kind, track sector, speed trap and speed sector.
 * Incoming UI update messages are routed by type: a track message rebuilds every column, car
 * messages go to a hidden template control and to every visible column, and a reset message
 * discards both. Highlighting, delta mode, font, background and filter changes made in one place
 * are pushed to every column, and highlighted IDs are kept so a rebuild can reapply them. Child
 * resize requests only set a flag, which a timer checks about every two seconds before it re-lays
 * out the columns. Appearance, filter and highlight state round-trip through XML.
 */
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Workbook;
using NLog;
using System.ComponentModel;
using System.Drawing;
using System.Xml;
using static BrivoVik.WinFormsControls.Scoreboards.TimeDataType;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class BaseBestSectorScoreboard : UserControl, IFilterableControl,
                                                 IConfigurableScoreboardAppearance,
                                                 IWorksheetControlInternal, IUIUpdateControl
    {

        #region Fields

        /// <summary>
        /// Shared by every instance. The GUID-like strings passed to it tag each log entry.
        /// </summary>
        private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
        
        /// <summary>
        /// Line width put into the car Add messages that prepopulate rebuilt columns.
        /// </summary>
        public const int DEFAULT_LINE_WIDTH = 2;

        /// <summary>
        /// Read from the culture active when the control is created, so exported CSV uses that
        /// culture's list separator, for example "," or ";".
        /// </summary>
        public readonly string CSVSeparator = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator;

        /// <summary>
        /// Source of the appearance settings copied onto each new column. Its events drive the
        /// Handle* appearance methods below.
        /// </summary>
        private ScoreboardAppearanceViewModel myScoreboardAppearance;

        /// <summary>
        /// Car IDs the user has highlighted. Kept apart from the columns so a rebuild can reapply
        /// them, and saved to XML.
        /// </summary>
        private List<string> myListOfHighlightedIDs = new List<string>();

        /// <summary>
        /// Set by highlight-all and cleared by unhighlight-all. Every column created while it is
        /// true starts fully highlighted.
        /// </summary>
        private bool myAreAllRowsHighlighted = false;

        /// <summary>
        /// Windows Forms timer, so ticks run on the UI thread that owns the control.
        /// </summary>
        private System.Windows.Forms.Timer myTimer;

        /// <summary>
        /// Set when a child column raises ResizeRequired and cleared when a layout pass runs. This
        /// lets several requests share one pass on the next timer tick.
        /// </summary>
        private bool myRefreshRequired;

        /// <summary>
        /// Guard that turns HandleResizeRequired into a no-op while a layout pass or a bulk refresh
        /// is running.
        /// </summary>
        private bool myBlockResizeEventHandling;

        /// <summary>
        /// Visible columns in left-to-right order. The order decides each column's x position and
        /// the CSV column order.
        /// </summary>
        protected List<BestSectorScoreboardControl> myListOfControls = new List<BestSectorScoreboardControl>();

        /// <summary>
        /// Never added to Controls. It receives every car message so the known cars can be replayed
        /// into columns built by a later track message.
        /// </summary>
        private BestSectorScoreboardControl myTemplateControl = new BestSectorScoreboardControl(0, eSectorTypes.LapTime, 0, "Lap Time", ListSortDirection.Ascending, true);

        private FilterObject myFilterObject = new FilterObject();

        /// <summary>
        /// Fixed for the life of the instance and exposed as ControlID.
        /// </summary>
        private Guid myControlID = Guid.NewGuid();

        #endregion

        #region Constructors

        /// <summary>
        /// Wires filter and appearance events, hides the autosize and column-config options this
        /// board does not offer, and starts the relayout timer.
        /// </summary>
        public BaseBestSectorScoreboard()
        {
            Dock = DockStyle.Fill;
            myFilterObject.FilterChanged += RefreshFilter;

            // Passes null to the view model constructor. Its effect depends on the unshown view
            // model.
            myScoreboardAppearance = new ScoreboardAppearanceViewModel(null);

            myScoreboardAppearance.AutoSizeColumnsButtonVisible = false;
            myScoreboardAppearance.AutoSizeRowsButtonVisible = false;
            myScoreboardAppearance.AutoSizeColumnsCheckboxVisible = false;
            myScoreboardAppearance.ColumnConfigVisible = false;
            
            myScoreboardAppearance.ChangeBlackBackground += HandleChangeBlackBackground;
            myScoreboardAppearance.ChangeLaptimeInSeconds += HandleChangeLaptimeInSeconds;
            myScoreboardAppearance.HighlightAllRows += HandleHighlightAllRows;
            myScoreboardAppearance.UnhighlightAllRows += HandleUnhighlightAllRows;
            myScoreboardAppearance.ChangeDGVFont += HandleChangeFont;
            myScoreboardAppearance.CopyToClipboard += HandleCopyToClipboard;
            myScoreboardAppearance.ScoreboardAppearanceOptionsChanged += HandleScoreboardAppearanceOptionsChanged;

            // Called after every handler is attached, so any option events it raises already reach
            // this control.
            myScoreboardAppearance.PushOptions();

            Resize += new System.EventHandler(HandleResizeRequired);


            myTimer = new System.Windows.Forms.Timer();
            // Random.Next(0, 200) gives 0 to 199, so the interval is 2000 to 2199 ms and differs a
            // little between instances.
            myTimer.Interval = 2000 + RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next(0, 200);
            myTimer.Tick += HandleTimerTick;
            myTimer.Start();
        }


        #endregion

        #region Clear Controls

        /// <summary>
        /// Works from the last column backwards. It removes each column from Controls, calls
        /// ResetColumn1Width, detaches the three handlers added at creation, drops it from the list
        /// and disposes it. An empty list does nothing.
        /// </summary>
        private void ClearControls()
        {
            while (myListOfControls.Count > 0)
            {
                Controls.Remove(myListOfControls[myListOfControls.Count - 1]);
                BestSectorScoreboardControl theControl = myListOfControls[myListOfControls.Count - 1];
                theControl.ResetColumn1Width();

                theControl.ResizeRequired -= SetRefreshRequiredFlag;
                theControl.RowHighlightChanged -= HandleRowHighlightChanged;
                theControl.DeltaModeChanged -= HandleDeltaModeChanged;
                myListOfControls.RemoveAt(myListOfControls.Count - 1);
                theControl.Dispose();
            }            
        }

        #endregion

        #region UI message handling

        /// <summary>
        /// Subclasses override this and the next two properties to leave out the matching summary
        /// column when a track message arrives.
        /// </summary>
        protected virtual bool ShowLapTime { get { return true; } }

        protected virtual bool ShowTheoLapTime { get { return true; } }

        protected virtual bool ShowRollingLapTime { get { return true; } }


        /// <summary>
        /// Rebuilds every column from the track definition inside one suspended layout. The order
        /// is the enabled lap, theo and rolling columns, then on-track sectors, non-track sectors,
        /// speed traps and speed sectors. Each new column subscribes to the three child events and
        /// copies the current seconds, background and speed settings. Known cars are then replayed
        /// into it, stored highlights are reapplied and the track length is set. Finally the
        /// current font is applied, which also runs a layout pass.
        /// </summary>
        protected virtual void HandleTrackUIUpdateMessage(TrackUIUpdateMessage aMessage)
        {
            SuspendLayout();
            ClearControls();

            int locationRunningCount;

            #region If Show Laptime, Create Laptime Control

            if (ShowLapTime == true)
            {
                BestSectorScoreboardControl theFirstControl = new BestSectorScoreboardControl(0, eSectorTypes.LapTime, 0, "Lap Time", ListSortDirection.Ascending, true);
                theFirstControl.ResizeRequired += SetRefreshRequiredFlag;
                theFirstControl.RowHighlightChanged += HandleRowHighlightChanged;
                theFirstControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theFirstControl);
                // Called before the Add below, so it sums the widths of every column already in
                // the list and the new one sits right after them. On an empty list the index is -1
                // and the result is 0.
                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);
                theFirstControl.Location = new Point(locationRunningCount, 0);
                theFirstControl.Height = Height;
                theFirstControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theFirstControl.BlackBackground = myScoreboardAppearance.BlackBackground;

                theFirstControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    // Highlight-all is applied before any rows exist. Cars are added further down.
                    theFirstControl.HighlightAllRows();
                }

                myListOfControls.Add(theFirstControl);
            }

            #endregion

            #region If Show Theo Lap Time, Create Theo Control

            if (ShowTheoLapTime == true)
            {
                BestSectorScoreboardControl theTheoControl = new BestSectorScoreboardControl(0, eSectorTypes.LapTime, 0, "Theo", ListSortDirection.Ascending, true);
                theTheoControl.ResizeRequired += SetRefreshRequiredFlag;
                theTheoControl.RowHighlightChanged += HandleRowHighlightChanged;
                theTheoControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theTheoControl);
                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);
                theTheoControl.Location = new Point(locationRunningCount, 0);
                theTheoControl.Height = Height;
                theTheoControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theTheoControl.BlackBackground = myScoreboardAppearance.BlackBackground;

                theTheoControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    theTheoControl.HighlightAllRows();
                }

                myListOfControls.Add(theTheoControl);
            }

            #endregion

            #region If Show Rolling Lap Time, Create Rolling Control

            if (ShowRollingLapTime == true)
            {
                BestSectorScoreboardControl theRollingControl = new BestSectorScoreboardControl(0, eSectorTypes.LapTime, 0, "Rolling", ListSortDirection.Ascending, true);
                theRollingControl.ResizeRequired += SetRefreshRequiredFlag;
                theRollingControl.RowHighlightChanged += HandleRowHighlightChanged;
                theRollingControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theRollingControl);
                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);
                theRollingControl.Location = new Point(locationRunningCount, 0);
                theRollingControl.Height = Height;
                theRollingControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theRollingControl.BlackBackground = myScoreboardAppearance.BlackBackground;

                theRollingControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    theRollingControl.HighlightAllRows();
                }

                myListOfControls.Add(theRollingControl);
            }

            #endregion

            #region On Track Sectors

            // Sector columns sort ascending, like the lap-time columns. Speed trap and speed
            // sector columns pass Descending instead.
            ListSortDirection sortDirection = ListSortDirection.Ascending;

            // ON TRACK SECTORS
            foreach (SectorInfo theInfo in aMessage.TrackDefinition.ListOfOnTrackSectors)
            {
                // First argument is the count plus one: with all three summary columns present,
                // the first on-track sector gets 4, the next 5, and so on.
                BestSectorScoreboardControl theSectorControl = new BestSectorScoreboardControl(myListOfControls.Count + 1, eSectorTypes.OnTrackSector, theInfo.SectorIndex, theInfo.SectorName, sortDirection, false);
                theSectorControl.ResizeRequired += SetRefreshRequiredFlag;
                theSectorControl.RowHighlightChanged += HandleRowHighlightChanged;
                theSectorControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theSectorControl);

                // With earlier columns of widths 100, 100 and 120 all visible, this returns 320
                // and the sector is placed at x = 320.
                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);

                theSectorControl.Location = new Point(locationRunningCount, 0);
                theSectorControl.Height = Height;
                theSectorControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theSectorControl.BlackBackground = myScoreboardAppearance.BlackBackground;

                theSectorControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    theSectorControl.HighlightAllRows();
                }

                myListOfControls.Add(theSectorControl);
            }

            #endregion

            #region Non Track Sectors

            // NON TRACK SECTORS
            foreach (SectorInfo theInfo in aMessage.TrackDefinition.ListOfNonTrackSectors)
            {
                BestSectorScoreboardControl theSectorControl = new BestSectorScoreboardControl(myListOfControls.Count + 1, eSectorTypes.NonTrackSector, theInfo.SectorIndex, theInfo.SectorName, sortDirection, false);
                theSectorControl.ResizeRequired += SetRefreshRequiredFlag;
                theSectorControl.RowHighlightChanged += HandleRowHighlightChanged;
                theSectorControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theSectorControl);

                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);

                theSectorControl.Location = new Point(locationRunningCount, 0);
                theSectorControl.Height = Height;
                theSectorControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theSectorControl.BlackBackground = myScoreboardAppearance.BlackBackground;

                theSectorControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    theSectorControl.HighlightAllRows();
                }

                myListOfControls.Add(theSectorControl);
            }

            #endregion

            #region Speed Trap Sectors

            // SPEED TRAPS
            foreach (SpeedTrapInfo theInfo in aMessage.TrackDefinition.ListOfSpeedTraps)
            {
                // Speed traps take their index and name from SpeedTrapInfo rather than SectorInfo.
                BestSectorScoreboardControl theSectorControl = new BestSectorScoreboardControl(myListOfControls.Count + 1, eSectorTypes.SpeedTrap, theInfo.SpeedTrapIndex, theInfo.SpeedTrapName, ListSortDirection.Descending, false);
                theSectorControl.ResizeRequired += SetRefreshRequiredFlag;
                theSectorControl.RowHighlightChanged += HandleRowHighlightChanged;
                theSectorControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theSectorControl);

                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);

                theSectorControl.Location = new Point(locationRunningCount, 0);
                theSectorControl.Height = Height;
                theSectorControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theSectorControl.BlackBackground = myScoreboardAppearance.BlackBackground;

                theSectorControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    theSectorControl.HighlightAllRows();
                }

                myListOfControls.Add(theSectorControl);
            }

            #endregion

            #region Speed Sectors

            // SPEED SECTORS
            foreach (SectorInfo theInfo in aMessage.TrackDefinition.ListOfSpeedSectors)
            {
                // Built with eSectorTypes.SpeedTrap and descending sort, from a SectorInfo.
                BestSectorScoreboardControl theSectorControl = new BestSectorScoreboardControl(myListOfControls.Count + 1, eSectorTypes.SpeedTrap, theInfo.SectorIndex, theInfo.SectorName, ListSortDirection.Descending, false);
                theSectorControl.ResizeRequired += SetRefreshRequiredFlag;
                theSectorControl.RowHighlightChanged += HandleRowHighlightChanged;
                theSectorControl.DeltaModeChanged += HandleDeltaModeChanged;
                Controls.Add(theSectorControl);

                locationRunningCount = GetRunningLengthOfGridViews(myListOfControls.Count - 1);
                theSectorControl.Location = new Point(locationRunningCount, 0);
                theSectorControl.Height = Height;
                theSectorControl.IsInSeconds = myScoreboardAppearance.LaptimeInSeconds;
                theSectorControl.BlackBackground = myScoreboardAppearance.BlackBackground;
                theSectorControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;

                if (myAreAllRowsHighlighted == true)
                {
                    theSectorControl.HighlightAllRows();
                }



                myListOfControls.Add(theSectorControl);
            }

            #endregion

            #region Prepopulate Cars into Controls

            // Every column gets an Add message for each car the template has seen, keeping the
            // template's car ID, category and row colour. Other fields are empty, Guid.Empty or
            // fixed defaults. Without this, cars seen before the track message would be missing
            // from the new columns.
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                foreach (BestSectorScoreboardDataContainer theContainer in myTemplateControl.ListOfCars.OriginalList)
                {
                    theControl.HandleCarMessage(new CarUIUpdateMessage(theContainer.CarID,
                                                                       Guid.Empty,
                                                                       theContainer.CategoryID,
                                                                       theContainer.RowColour,
                                                                       CarUIUpdateMessage.MessageType.Add,
                                                                       "",
                                                                       "",
                                                                       "",
                                                                       false,
                                                                       Guid.Empty,
                                                                       theContainer.CarID,
                                                                       BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid,
                                                                       DEFAULT_LINE_WIDTH,
                                                                       BeldeVel.ReportGeneration.Globals.eMarkerStyle.None,
                                                                       10,
                                                                       Color.Empty));
                }
            }

            #endregion

            #region Highlight Rows

            // Runs after prepopulation so the rows for the stored IDs already exist.
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                foreach (string theString in myListOfHighlightedIDs)
                {
                    theControl.SetRowHighlighted(theString, true);
                }
            }

            #endregion

            #region Set Other Things

            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.TrackLength = aMessage.TrackDefinition.TrackLength;
            }

            #endregion

            // Layout stays suspended until here. Font application below sizes rows and headers and
            // then runs a full layout pass.
            ResumeLayout(false);
            HandleChangeFont(myScoreboardAppearance.Font);
        }

        /// <summary>
        /// Only updates the view model. The columns receive the value through
        /// HandleScoreboardAppearanceOptionsChanged if the view model raises that event.
        /// </summary>
        protected virtual void HandleUserOptionsUIUpdateMessage(UserOptionsUIUpdateMessage message)
        {
            ScoreboardAppearanceViewModel.LaptimeInSpeed = message.SpeedAsLapTime;
        }

        #endregion

        #region Row Highlighting

        /// <summary>
        /// Handler for each column's ResizeRequired. Layout waits for the next timer tick, which
        /// keeps repeated requests from each triggering a full pass.
        /// </summary>
        private void SetRefreshRequiredFlag()
        {
            myRefreshRequired = true;
        }

        /// <summary>
        /// Keeps the stored ID list free of duplicates: adding an ID already present changes
        /// nothing, and removing an absent ID is a no-op. The change is then sent to every column,
        /// including the one that raised it, so all columns agree.
        /// </summary>
        private void HandleRowHighlightChanged(string anItemID, bool anIsHighlighted)
        {
            if (anIsHighlighted == true && myListOfHighlightedIDs.Contains(anItemID) == false)
            {
                myListOfHighlightedIDs.Add(anItemID);
            }
            else if (anIsHighlighted == false)
            {
                myListOfHighlightedIDs.Remove(anItemID);
            }

            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.SetRowHighlighted(anItemID, anIsHighlighted);
            }
        }

        #endregion

        /// <summary>
        /// A delta request from any column applies to every column. None clears deltas everywhere.
        /// Any other mode shows all columns as deltas relative to the given item.
        /// </summary>
        private void HandleDeltaModeChanged(string anItemID, eDeltaValueDisplayMode aDeltaMode)
        {
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                if (aDeltaMode == eDeltaValueDisplayMode.None)
                {
                    theControl.ClearAllColumnsDelta();
                }
                else
                {
                    theControl.SetAllColumnsToDelta(anItemID, aDeltaMode);
                }
            }
        }

        /// <summary>
        /// Sums Width over visible columns from index 0 to aFinalIndex, capped at the last column.
        /// A negative index gives 0. Columns whose IsVisible is false add nothing, so visible
        /// columns close up.
        /// </summary>
        private int GetRunningLengthOfGridViews(int aFinalIndex)
        {


            int finalIndex = Math.Min(aFinalIndex, myListOfControls.Count - 1);
            int sum = 0;
            for (int i = 0; i <= finalIndex; i++)
            {
                if (myListOfControls[i].IsVisible == true)
                {
                    sum += myListOfControls[i].Width;
                }
            }

            return sum;
        }

        /// <summary>
        /// Sets the font on cell, column header and row header styles of every column, then resizes
        /// rows and header height. Column sizes change with the font, so a full layout pass
        /// follows.
        /// </summary>
        private void HandleChangeFont(System.Drawing.Font aFont)
        {
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.DefaultCellStyle.Font = aFont;
                theControl.ColumnHeadersDefaultCellStyle.Font = aFont;
                theControl.RowHeadersDefaultCellStyle.Font = aFont;
                theControl.AutoResizeRows();
                theControl.AutoResizeColumnHeadersHeight();
            }
            HandleResizeRequired(null, null);
        }

        /// <summary>
        /// Lays out every column inside one suspended layout. It syncs Visible to IsVisible and
        /// places each visible column after the visible ones before it, offset by
        /// AutoScrollPosition. Each column gets the control's height, or 20 less when the
        /// horizontal scrollbar shows. The flag clears first, so a request that arrives during the
        /// pass still waits for a later tick.
        /// </summary>
        protected void HandleResizeRequired(object sender, EventArgs? e)
        {
            myRefreshRequired = false;

            // Returns at once while a pass or bulk refresh is running. This covers layout events
            // raised during the pass and the timer.
            if (myBlockResizeEventHandling == true)
            {
                return;
            }

            myBlockResizeEventHandling = true;

            SuspendLayout();

            for (int i = 0; i <= myListOfControls.Count - 1; i++)
            {
                myListOfControls[i].Visible = myListOfControls[i].IsVisible;

                if (myListOfControls[i].IsVisible == true)
                {
                    // AutoScrollPosition is zero or negative once scrolled, so with 150 px to the
                    // left and running length 320 the column goes to x = 170.
                    int runningLength = GetRunningLengthOfGridViews(i - 1);
                    myListOfControls[i].Location = new Point(AutoScrollPosition.X + runningLength, AutoScrollPosition.Y);

                    // Height 300 with the scrollbar showing gives 280. At 50 or less the full
                    // height is kept.
                    if (HorizontalScroll.Visible == true && Height > 50)
                    {
                        myListOfControls[i].Height = Height - 20;
                    }
                    else
                    {
                        myListOfControls[i].Height = Height;
                    }
                    myListOfControls[i].SetWidth();
                }
            }

            ResumeLayout(true);

            myBlockResizeEventHandling = false;
        }

        /// <summary>
        /// Copies the sender's first displayed row index to every other column so all columns
        /// scroll together vertically. The sender must be a BestSectorScoreboardControl or the cast
        /// throws.
        /// </summary>
        private void HandleSingleScrollbar(object sender, ScrollEventArgs e)
        {
            BestSectorScoreboardControl senderControl = (BestSectorScoreboardControl)sender;
            foreach (BestSectorScoreboardControl theControl in myListOfControls.Where(x => x != senderControl))
            {
                theControl.FirstDisplayedScrollingRowIndex = senderControl.FirstDisplayedScrollingRowIndex;
            }
        }

        /// <summary>
        /// Replaces the template with a fresh one, which forgets every car seen so far. It then
        /// removes all columns and any other child controls. Highlight and filter state is kept.
        /// </summary>
        private void HandleResetUIUpdateMessage()
        {
            if (myTemplateControl != null)
            {
                myTemplateControl.Dispose();
                myTemplateControl = null;
            }
            myTemplateControl = new BestSectorScoreboardControl(0, eSectorTypes.LapTime, 0, "Lap Time", ListSortDirection.Ascending, true);
            ClearControls();
            Controls.Clear();

        }

        #region Car UI Update Message

        /// <summary>
        /// Re-marks every stored highlighted ID as highlighted in every column. It never
        /// unhighlights, so rows highlighted by other means stay as they are.
        /// </summary>
        public void RefreshRowHighlighting()
        {
            foreach (string theItemID in myListOfHighlightedIDs)
            {
                foreach (BestSectorScoreboardControl theControl in myListOfControls)
                {
                    theControl.SetRowHighlighted(theItemID, true);
                }
            }
        }

        /// <summary>
        /// Single-message path: refresh is always allowed.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
        {
            HandleCarUIUpdateMessage(aMessage, true);
        }

        /// <summary>
        /// The template always sees the message first, so a later rebuild replays it. Each column
        /// reports whether it handled the car. Only those columns resize their rows, and only then
        /// are filter and highlights reapplied. Bulk processing passes false here so that work
        /// happens once at the end.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            bool carHasBeenSeen = false;
            myTemplateControl.HandleCarMessage(aMessage);


            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                bool theResult = theControl.HandleCarMessage(aMessage);
                if (theResult == true)
                {
                    carHasBeenSeen = true;
                    theControl.AutoResizeRows();
                }

            }

            if (carHasBeenSeen == true && anAllowRefresh == true)
            {
                RefreshFilter();
                RefreshRowHighlighting();
            }

        }

        #endregion

        #region Filtering

        /// <summary>
        /// The same instance lives for the control's lifetime. Its FilterChanged event reapplies
        /// the filter to all columns.
        /// </summary>
        public FilterObject FilterObject
        {
            get { return myFilterObject; }
        }

        public void RefreshFilter(object sender, EventArgs e)
        {
            RefreshFilter();
        }

        /// <summary>
        /// Each column keeps rows whose car ID or category ID appears in the filter's lists, plus
        /// the class-leader settings. How the two predicates combine is up to ApplyFilter.
        /// </summary>
        public void RefreshFilter()
        {
            SuspendLayout();
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.ApplyFilter(x => myFilterObject.ListOfCars.Contains(x.CarID), x => myFilterObject.ListOfCategories.Contains(x.CategoryID), myFilterObject.ShowClassLeaders, myFilterObject.ClassesToShowLeader);
            }
            ResumeLayout(false);
        }

        #endregion

        #region Timer

        /// <summary>
        /// Does nothing while a layout pass or bulk refresh holds the guard. The flag then stays
        /// set and is handled on a later tick.
        /// </summary>
        private void HandleTimerTick(object sender, EventArgs e)
        {
            if (myBlockResizeEventHandling == false)
            {
                if (myRefreshRequired == true)
                {
                    HandleResizeRequired(null, null);
                    myRefreshRequired = false;
                }
            }
        }

        #endregion

        #region Export to CSV

        /// <summary>
        /// Writes every visible column of every visible grid side by side, header first, to a UTF-8
        /// file that is overwritten. All values are quoted and joined by CSVSeparator. Success or
        /// failure is reported with a desktop alert, and failures are also logged.
        /// </summary>
        protected void ExportToCSV(string aFilePath)
        {
            try
            {
                // The row count is the longest column's RowCount. When every column is empty it
                // returns before the file is opened, so no file and no alert result.
                int count = 0;

                foreach (BestSectorScoreboardControl theControl in myListOfControls)
                {
                    count = Math.Max(count, theControl.RowCount);
                }

                if (count <= 0)
                {
                    return;
                }

                using (System.IO.StreamWriter theFile = new System.IO.StreamWriter(aFilePath, false, System.Text.Encoding.UTF8))
                {
                    string theOutputString = "";

                    foreach (BestSectorScoreboardControl theControl in myListOfControls)
                    {
                        if (theControl.Visible == true)
                        {
                            for (int c = 0; c <= theControl.Columns.Count - 1; c++)
                            {
                                if (theControl.Columns[c].Visible == true)
                                {
                                    theOutputString += "\"" + theControl.Columns[c].HeaderText + "\"" + CSVSeparator;
                                }
                            }
                        }
                    }
                    // Drops the separator after the last header. For example "\"Lap
                    // Time\",\"S1\"," becomes "\"Lap Time\",\"S1\"" when the separator is ",".
                    if (theOutputString.EndsWith(CSVSeparator))
                    {
                        theOutputString = theOutputString.Substring(0, theOutputString.Length - CSVSeparator.Length);
                    }
                    theFile.WriteLine(theOutputString);

                    for (int r = 0; r <= count - 1; r++)
                    {
                        theOutputString = "";

                        foreach (BestSectorScoreboardControl theControl in myListOfControls)
                        {
                            if (theControl.Visible == true)
                            {
                                for (int c = 0; c <= theControl.Columns.Count - 1; c++)
                                {
                                    if (theControl.Columns[c].Visible == true)
                                    {
                                        // A grid with fewer rows than the longest, or a null cell,
                                        // writes "" so every row keeps the same number of fields
                                        // as the header.
                                        if (r < theControl.RowCount && theControl.Rows[r].Cells[c].Value != null)
                                        {
                                            theOutputString += "\"" + theControl.Rows[r].Cells[c].Value.ToString() + "\"" + CSVSeparator;
                                        }
                                        else
                                        {
                                            theOutputString += "\"\"" + CSVSeparator;
                                        }

                                    }
                                }
                            }
                        }

                        theOutputString = theOutputString.Substring(0, theOutputString.Length - CSVSeparator.Length);
                        theFile.WriteLine(theOutputString);
                    }
                }

                DesktopAlert.Show("The CSV file was successfully created at: " + aFilePath, DevComponents.DotNetBar.Controls.eDesktopAlertColor.RoyalBlue, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight);
            }
            catch (Exception e)
            {
                logger.Error(e, "{9CD9DBC5-A26E-4903-89FE-006EB2CC4710}", "Error exporting best sector scoreboard to CSV");
                DesktopAlert.Show("There was an error creating the CSV file.", DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight);
            }
        }
        #endregion

        #region IConfigurable Methods

        /// <summary>
        /// Writes the filter and appearance through their own serializers, then an
        /// AreAllRowsHighlighted element and a ListOfHighlightedCars element with one
        /// HighlightedCar child per stored ID. LoadFromXML reads these same element names.
        /// </summary>
        public virtual void SaveToXML(XmlElement parentXMLElement)
        {
            #region Filter Object

            if (myFilterObject != null)
            {
                myFilterObject.SaveXML(parentXMLElement);
            }

            #endregion

            #region Scoreboard Appearance

            if (myScoreboardAppearance != null)
            {
                myScoreboardAppearance.SaveToXML(parentXMLElement);
            }

            #endregion

            #region Highlighting

            // Written with bool.ToString(), "True" or "False", which bool.Parse reads back.
            XMLHelperFunctions.WriteToXML("AreAllRowsHighlighted", myAreAllRowsHighlighted.ToString(), parentXMLElement);
            XmlElement highlightedListElement = parentXMLElement.OwnerDocument.CreateElement("ListOfHighlightedCars");

            foreach (string theItemID in myListOfHighlightedIDs)
            {
                XmlElement carElement = parentXMLElement.OwnerDocument.CreateElement("HighlightedCar");
                carElement.InnerText = theItemID;
                highlightedListElement.AppendChild(carElement);
            }

            parentXMLElement.AppendChild(highlightedListElement);

            #endregion
        }

        /// <summary>
        /// Restores state written by SaveToXML. The filter is loaded and reapplied at once, and
        /// appearance options are pushed to their handlers. Non-empty highlighted IDs are appended
        /// to the current list. An AreAllRowsHighlighted value that is not a valid bool makes
        /// bool.Parse throw.
        /// </summary>
        public virtual void LoadFromXML(XmlElement parentXMLElement)
        {
            #region Filter Object

            if (myFilterObject != null)
            {
                myFilterObject.LoadXML(parentXMLElement);
                RefreshFilter();
            }

            #endregion

            #region Scoreboard Appearance

            if (myScoreboardAppearance != null)
            {
                myScoreboardAppearance.LoadFromXML(parentXMLElement);
                myScoreboardAppearance.PushOptions();
            }

            #endregion

            #region Load Other Stuff

            foreach (XmlElement theChildElement in parentXMLElement.ChildNodes)
            {
                switch (theChildElement.Name)
                {
                    case "AreAllRowsHighlighted":
                        myAreAllRowsHighlighted = bool.Parse(theChildElement.InnerText);
                        break;
                    case "ListOfHighlightedCars":

                        foreach (XmlElement theCarElement in theChildElement.ChildNodes)
                        {
                            if (theCarElement.Name == "HighlightedCar")
                            {
                                if (theCarElement.InnerText != null && theCarElement.InnerText.Length > 0)
                                {
                                    myListOfHighlightedIDs.Add(theCarElement.InnerText);
                                }
                            }
                        }

                        break;
                }
            }

            // This Action will undo the All Rows Highlighted effects on new items, but this needs to be done as all the rows are Highlighted in the HighlightAllRows controller, and 
            // all the loaded values have nothing to do with the updated display.
            if (myAreAllRowsHighlighted == true)
            {
                // Sets the flag again and highlights all rows of the existing columns. Columns
                // built later start highlighted because of the flag.
                HandleHighlightAllRows();
            }

            #endregion
        }

        #endregion

        #region IConfigurableScoreboardAppearance Methods

        public ScoreboardAppearanceViewModel ScoreboardAppearanceViewModel { get { return myScoreboardAppearance; } }

        /// <summary>
        /// Only columns with IsAllowedSpeed take the lap-time-as-speed setting. The others keep
        /// their current mode.
        /// </summary>
        private void HandleScoreboardAppearanceOptionsChanged(object sender, EventArgs e)
        {
            foreach (BestSectorScoreboardControl theControl in myListOfControls.Where(x => x.IsAllowedSpeed == true))
            {
                theControl.IsInSpeed = myScoreboardAppearance.LaptimeInSpeed;
            }
        }

        public void HandleChangeBlackBackground(bool aBlackBackground)
        {
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.BlackBackground = aBlackBackground;
            }
            // The board's own background follows too, so gaps between columns match.
            BackColor = aBlackBackground == true ? Color.Black : Color.White;
        }

        public void HandleChangeLaptimeInSeconds(bool aLaptimeInSeconds)
        {
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.IsInSeconds = aLaptimeInSeconds;
            }
        }

        /// <summary>
        /// The flag outlives the columns, so columns created by a later track message also start
        /// fully highlighted.
        /// </summary>
        private void HandleHighlightAllRows()
        {
            myAreAllRowsHighlighted = true;
            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.HighlightAllRows();
            }
        }

        /// <summary>
        /// Clears only the all-rows flag and each column's rows. Individually stored IDs stay in
        /// the list and return on the next RefreshRowHighlighting.
        /// </summary>
        private void HandleUnhighlightAllRows()
        {
            myAreAllRowsHighlighted = false;

            foreach (BestSectorScoreboardControl theControl in myListOfControls)
            {
                theControl.UnHighlightAllRows();
            }
        }


        /// <summary>
        /// Renders the whole control at its current size into a bitmap and puts it on the
        /// clipboard. Either step can fail. It is logged and the method returns without the success
        /// alert.
        /// </summary>
        private void HandleCopyToClipboard()
        {
            Bitmap theBitmap = new Bitmap(Width, Height);

            try
            {
                DrawToBitmap(theBitmap, ClientRectangle);
            }
            catch (Exception e)
            {
                logger.Error(e, "{7F376C24-6052-4EFA-B8FF-5DDA1847B0D0}", "Error drawing best sector scoreboard to a bitmap");
                return;
            }

            try
            {
                Clipboard.SetImage(theBitmap);
            }
            catch (Exception e)
            {
                logger.Error(e, "{0D933A3B-211F-4E51-B5B4-B6FF24EFBF39}", "Error copying best sector scoreboard bitmap to the Clipboard");
                return;
            }

            DesktopAlert.Show("The best sector scoreboard has been copied to your clipboard", DevComponents.DotNetBar.Controls.eDesktopAlertColor.RoyalBlue, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight);
        }

        #endregion

        #region IFilterableControl Methods

        /// <summary>
        /// Explicit implementation that maps the interface's Name onto the control's Name.
        /// </summary>
        string IFilterableControl.Name { get => Name; set => Name = value; }

        #endregion

        #region IWorksheetControl

        public Guid ControlID => myControlID;

        public event RequestCloseWorksheetEventHandler? RequestCloseWorksheet;
        public event WorksheetNameChangedEventHandler? WorksheetNameChanged;
        public event AddNewWorksheetEventHandler? AddNewWorksheet;

        public bool CanBeSavedInLayout => true;

        public virtual DevComponents.DotNetBar.RibbonBar[] GetRibbonBar()
        {
            return [];
        }

        public IProjectObject? GetWorksheetProjectControl()
        {
            return null;
        }

        /// <summary>
        /// Always reads false, and the setter ignores any value.
        /// </summary>
        public bool IsAddedToProject { get => false; set { } }

        /// <summary>
        /// Detaches the filter handler and four of the appearance handlers, then stops, detaches
        /// and disposes the timer so no later tick runs a layout pass. Always returns true.
        /// </summary>
        public virtual bool CloseWorksheet()
        {
            myFilterObject.FilterChanged -= RefreshFilter;

            myScoreboardAppearance.ChangeBlackBackground -= HandleChangeBlackBackground;
            myScoreboardAppearance.ChangeLaptimeInSeconds -= HandleChangeLaptimeInSeconds;
            myScoreboardAppearance.HighlightAllRows -= HandleHighlightAllRows;
            myScoreboardAppearance.UnhighlightAllRows -= HandleUnhighlightAllRows;

            myTimer.Stop();
            myTimer.Tick -= HandleTimerTick;
            myTimer.Dispose();

            return true;
        }

        public bool RenameAllowed => true;

        public HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        public Icon WorksheetIcon => Properties.Resources.BestSectorScoreboard;

        public Control WorksheetControl => this;

        /// <summary>
        /// Setting the name raises WorksheetNameChanged with the new value.
        /// </summary>
        public string WorksheetName
        {
            get => Name;
            set
            {
                Name = value;
                WorksheetNameChanged?.Invoke(this, Name);
            }
        }

        public virtual DatabaseRequest[]? GetDatabaseRequests()
        {
            return null;
        }

        #endregion

        #region IWorksheetControlInternal

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {

        }

        /// <summary>
        /// False, so PaintControl, which does nothing, is not expected to be called for repaints.
        /// </summary>
        public bool RequiresPaint => false;

        public bool RunsInUIThread => true;

        #endregion

        #region IUIUpdateControl

        public List<IUIUpdateMessage>? GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        /// <summary>
        /// True, so initial data is expected as a BulkRefreshDataUIUpdateMessage handled by
        /// HandleBulkRefreshDataUIUpdateMessage.
        /// </summary>
        public bool UseBulkInitialization => true;

        public bool ReinitializationFlag { get; set; }

        public List<IUIUpdateMessage>? BroadcastUIUpdateMessages()
        {
            return null;
        }

        public List<IUIDbMessage>? GetDatabaseMessages()
        {
            return null;
        }

        #endregion

        #region Received Messages

        /// <summary>
        /// Bulk messages take the batched path. Everything else is handled one at a time with the
        /// per-message refresh enabled.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage msg)
        {
            if (msg is BulkRefreshDataUIUpdateMessage bulkMessage)
            {
                HandleBulkRefreshDataUIUpdateMessage(bulkMessage);
                return;
            }

            ProcessUIUpdateMessage(msg, false);
        }

        /// <summary>
        /// Holds the resize guard and suspends layout while each contained message is processed in
        /// bulk mode. Car messages skip their per-message refresh, and track messages mark new
        /// columns as bulk-importing. Afterwards the bulk flag is cleared on all columns, filter
        /// and highlights are applied once, and a single layout pass runs once the guard is
        /// released.
        /// </summary>
        public void HandleBulkRefreshDataUIUpdateMessage(BulkRefreshDataUIUpdateMessage message)
        {
            myBlockResizeEventHandling = true;
            SuspendLayout();

            foreach (BaseUIUpdateMessage theMessage in message.ListOfUIUpdateMessages)
            {
                ProcessUIUpdateMessage(theMessage, true);
            }

            foreach (BestSectorScoreboardControl bestSectorControl in myListOfControls)
            {
                bestSectorControl.MyIsBulkImport = false;
            }

            ResumeLayout();
            RefreshFilter();
            RefreshRowHighlighting();

            myBlockResizeEventHandling = false;
            // Runs after the guard is released. Otherwise HandleResizeRequired would return
            // without laying anything out.
            HandleResizeRequired(null, null);
        }

        /// <summary>
        /// Dispatches on the message's runtime type: car, track, reset and user-options messages.
        /// Any other type is ignored. isBulk turns off the per-car refresh and marks columns built
        /// by a track message as part of a bulk import.
        /// </summary>
        protected virtual void ProcessUIUpdateMessage(IUIUpdateMessage m, bool isBulk = false)
        {
            if (m is CarUIUpdateMessage carMessage)
            {
                HandleCarUIUpdateMessage(carMessage, !isBulk);
                return;
            }

            if (m is TrackUIUpdateMessage trackMessage)
            {
                HandleTrackUIUpdateMessage(trackMessage);

                if (isBulk == true)
                {
                    // Set after HandleTrackUIUpdateMessage, so it marks the columns just built.
                    // HandleBulkRefreshDataUIUpdateMessage clears it at the end.
                    foreach (BestSectorScoreboardControl theControl in myListOfControls)
                    {
                        theControl.MyIsBulkImport = true;
                    }
                }

                return;
            }

            if (m is ResetUIUpdateMessage)
            {
                HandleResetUIUpdateMessage();
                return;
            }

            if (m is UserOptionsUIUpdateMessage message)
            {
                HandleUserOptionsUIUpdateMessage(message);
            }
        }
        #endregion
    }
}
