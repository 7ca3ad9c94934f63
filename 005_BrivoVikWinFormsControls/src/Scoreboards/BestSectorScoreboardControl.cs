/*
 * Shows one sector's best times as a two-column grid of cars, with the car number in column 0 and
 * the best time in column 1, sorted on SectorTime in the direction given to the constructor. Car
 * messages add a row for each new car or refresh the colour and category of an existing one.
 * Best-sector calls store a time on the car's container and push it into the grid only when its
 * mode matches the mode on display. Column widths come from text measured in the grid fonts, and
 * the control sizes itself to fit them. The message handlers search myList.OriginalList, while the
 * filter and the exports work on myList.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using NLog;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class BestSectorScoreboardControl : ScoreboardDGV<BestSectorScoreboardDataContainer>
    {
        #region EVENTS

        public delegate void ResizeRequiredEventHandler();

        /// <summary>
        /// Raised after the vertical scroll bar shows or hides and SetWidth has already applied the
        /// new width. Calls to SetWidth from elsewhere do not raise it.
        /// </summary>
        public event ResizeRequiredEventHandler ResizeRequired;

        #endregion EVENTS

        #region DATA MEMBERS

        private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        private int myIndex;

        private int mySectorIndex;
        public int SectorIndex { get { return mySectorIndex; } }

        private eSectorTypes mySectorType;
        public eSectorTypes SectorType { get { return mySectorType; } }

        private string mySectorName;

        public string SectorName { get { return mySectorName; } }

        private bool _isAllowedSpeed;

        public AdvBindingList<BestSectorScoreboardDataContainer> ListOfCars { get { return myList; } }

        public bool IsAllowedSpeed { get { return _isAllowedSpeed; } }

        public bool IsVisible { get; set; } = true;

        /// <summary>
        /// Cached width of column 0. The constructor and ResetColumn1Width set it, HandleCarMessage
        /// only ever widens it, and SetWidth reads it without measuring again.
        /// </summary>
        private int _col1Width;

        #endregion DATA MEMBERS

        #region CONSTRUCTORS

        /// <summary>
        /// The list given to the base sorts on the SectorTime property with a
        /// DefaultScoreboardSorter in the same direction, so the sort direction of the grid and of
        /// the comparer start out matching.
        /// </summary>
        public BestSectorScoreboardControl(int anIndex, eSectorTypes aSectorType, int aSectorIndex, string aSectorName, ListSortDirection aListSortDirection,
            bool anIsAllowedSpeed)
            : base(new AdvBindingList<BestSectorScoreboardDataContainer>(new DefaultScoreboardSorter(aListSortDirection), "SectorTime", aListSortDirection), "", (a) => Color.Black, true, false, true) //Start with old default settings of true for FullSortOnChange and false for IncrementalUpdate
        {
            using (Graphics myGraphics = this.CreateGraphics())
            {
                // Column 0 gets the wider of two widths, each plus one pixel: two digits in the
                // cell font, or the column 0 header in the header font.
                _col1Width = Math.Max((int)myGraphics.MeasureString("00", this.DefaultCellStyle.Font).Width + 1, (int)myGraphics.MeasureString(this
                    .Columns[0].HeaderText, this.ColumnHeadersDefaultCellStyle.Font).Width + 1);
            }

            this.VerticalScrollBar.VisibleChanged += new EventHandler(HandleVerticalScrollBarVisibleChanged);

            _isAllowedSpeed = anIsAllowedSpeed;

            myIndex = anIndex;
            mySectorType = aSectorType;
            mySectorIndex = aSectorIndex;
            mySectorName = aSectorName;
            this.Dock = DockStyle.None;

            // Column widths are set by SetWidth rather than by an automatic size on every refresh,
            // so switching this back on would overwrite the measured widths.
            this.AutoSizeColumnsEachRefresh = false;
            this.DrawSortGlyph = false;
            // Header text is resolved here, so the sector name must already be stored for
            // GetColumnHeaderTextFromEscapedText to put it in place of the escape token.
            RefreshColumnNames();

            SetWidth();
            this.SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
        }

        #endregion CONSTRUCTORS

        /// <summary>
        /// When the scroll bar appears, the width the control needs grows by the extra margin added
        /// in SetWidth, so the width is recomputed before listeners are told to re-lay out.
        /// </summary>
        private void HandleVerticalScrollBarVisibleChanged(object sender, EventArgs e)
        {
            SetWidth();
            if (ResizeRequired != null)
            {
                ResizeRequired();
            }
        }

        /// <summary>
        /// Column 1 is measured again on each call, while column 0 uses the cached _col1Width. The
        /// control width is then the sum of both columns plus a margin.
        /// </summary>
        public void SetWidth()
        {
            int col1Width;
            int col2Width;
            using (var newGDI = this.CreateGraphics())
            {
                col1Width = _col1Width;

                // Column 1 fits a sample time of two-digit minutes and milliseconds, or the header
                // with two extra W characters as padding, whichever is wider, plus one pixel.
                col2Width = Math.Max((int)newGDI.MeasureString("00:00.000", this.DefaultCellStyle.Font).Width + 1, (int)newGDI.MeasureString(this
                    .Columns[1].HeaderText + "WW", this.ColumnHeadersDefaultCellStyle.Font).Width + 1);
            }
             
            this.Columns[0].Width = col1Width;
            this.Columns[1].Width = col2Width;

            if (this.VerticalScrollBar.Visible)
            {
                // The margin is 20 pixels when the vertical scroll bar shows and 2 otherwise. For
                // example, widths of 30 and 70 give 120 with the scroll bar and 102 without it.
                this.Width = col1Width + col2Width + 20;
            }
            else
            {
                this.Width = col1Width + col2Width + 2;
            }

            int originalWidth = Width;
            // Setting a different width first and then the computed one makes the control go
            // through a real resize, even when the computed width equals the current width.
            this.Width = 10;
            this.Width = originalWidth;
        }

        /// <summary>
        /// Measures three digits instead of the two used in the constructor, still bounded below by
        /// the header width. SetWidth must be called afterwards for the columns to use the new
        /// value.
        /// </summary>
        internal void ResetColumn1Width()
        {
            using (var newGDI = this.CreateGraphics())
            {
                _col1Width = Math.Max((int)newGDI.MeasureString("000", this.DefaultCellStyle.Font).Width + 1, (int)newGDI.MeasureString(this.Columns[0].HeaderText, this.ColumnHeadersDefaultCellStyle.Font).Width + 1);
            }
        }

        #region MESSAGE PROCESSING
        /// <summary>
        /// Returns true if this was a new car added to the scoreboard, 
        /// false if a current car in the scoreboard was updated.
        /// </summary>
        /// <param name="aMessage"></param>
        /// <returns></returns>
        public bool HandleCarMessage(CarUIUpdateMessage aMessage)
        {
            // Cars are matched by comparing CarNumber with the message ItemID, searching the
            // original list so that cars hidden by a filter are still found and not added a second
            // time.
            foreach (BestSectorScoreboardDataContainer c in myList.OriginalList)
            {
                if (c.CarNumber == aMessage.ItemID)
                {
                    c.RowColour = aMessage.CarColor;
                    // The category is overwritten unless the message carries exactly the fixed
                    // string tested here, in which case the existing category is kept. The colour
                    // is always updated.
                    if (aMessage.CategoryString != "%^&*&^%")
                    {
                        c.CategoryID = aMessage.CategoryString;
                    }
                    return false;
                }
            }

            // The container is flagged as a speed value only when this sector is a speed trap.
            BestSectorScoreboardDataContainer b = new BestSectorScoreboardDataContainer(aMessage.ItemID, aMessage.CategoryString, aMessage.CarColor,
                mySectorType == eSectorTypes.SpeedTrap, _isAllowedSpeed);
            myList.Add(b);

            using (Graphics myGraphics = this.CreateGraphics())
            {
                int col1Width = Math.Max((int)myGraphics.MeasureString(aMessage.ItemID, this.DefaultCellStyle.Font).Width + 1, (int)myGraphics.
                    MeasureString(this.Columns[0].HeaderText, this.ColumnHeadersDefaultCellStyle.Font).Width + 1);
                // The column only grows: a new car number narrower than the cached width leaves
                // the layout as it is, so SetWidth runs only when a wider number arrives.
                if (col1Width > _col1Width)
                {
                    _col1Width = col1Width;
                    SetWidth();
                }
            }
            return true;
        }

        /// <summary>
        /// Passes false for aBlockRefresh and forwards the rest of the arguments unchanged.
        /// </summary>
        public void HandleNewBestSector(string aCarID, double aTime, eBestSectorScoreboardTimeMode timeMode, eBestSectorScoreboardTimeMode currentScoreboardTimeMode)
        {
            HandleNewBestSector(aCarID, aTime, false, timeMode, currentScoreboardTimeMode);
        }

        /// <summary>
        /// A car ID with no container is ignored without an error. Only the first container with a
        /// matching CarNumber is updated.
        /// </summary>
        public void HandleNewBestSector(string aCarID, double aTime, bool aBlockRefresh, eBestSectorScoreboardTimeMode timeMode, eBestSectorScoreboardTimeMode currentScoreboardTimeMode)
        {
            foreach (BestSectorScoreboardDataContainer container in myList.OriginalList)
            {
                if (container.CarNumber == aCarID)
                {
                    // The container stores the time for every mode. The grid cell is updated only
                    // for the mode currently displayed, so a time in another mode stays hidden
                    // until RefreshBestSectorTime switches to that mode.
                    container.UpdateSector(aTime, timeMode);
                    if (timeMode == currentScoreboardTimeMode)
                    {
                        UpdateTimeDataTypeValue(container.SectorTime, container, "SectorTime", aTime);
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// Used when the displayed mode changes. Each car's shown SectorTime is replaced with the
        /// best time its container holds for the given mode, sector type and sector name.
        /// </summary>
        public void RefreshBestSectorTime(eBestSectorScoreboardTimeMode timeMode)
        {
            foreach (BestSectorScoreboardDataContainer container in myList.OriginalList)
            {
                double newBestTime = container.GetBestTime(timeMode, SectorType, SectorName);
                UpdateTimeDataTypeValue(container.SectorTime, container, "SectorTime", newBestTime);
            }
        }
        #endregion MESSAGE PROCESSING

        #region OVERRIDDEN PROPERTIES AND METHODS
        /// <summary>
        /// Replaces each escape token \s in a header with the sector name. For example, with sector
        /// name S2, a header of "Best \s" becomes "Best S2". Headers without the token are returned
        /// unchanged.
        /// </summary>
        protected override string GetColumnHeaderTextFromEscapedText(string anEscapedColumnHeader, string aColName)
        {
            if (anEscapedColumnHeader.Contains(@"\s"))
            {
                anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\s", mySectorName);
            }
            return anEscapedColumnHeader;
        }
        #endregion OVERRIDDEN PROTECTED PROPERTIES AND METHODS

        public void ApplyFilter(Func<BestSectorScoreboardDataContainer, bool> carFilterFunc, Func<BestSectorScoreboardDataContainer,
                bool> categoryFilterFunc, bool showClassLeader, List<string> classesToShowLeader)
        {
            //Added to try and keep the list as close to where it was prior to the refresh
            int firstRow = this.FirstDisplayedScrollingRowIndex;

            this.SuspendLayout();
            // Binding is suspended while both filters are applied together, so the grid rebuilds
            // once instead of reacting to each change in the list.
            BindingSource.SuspendBinding();

            myList.ApplyDoubleFilter(carFilterFunc, categoryFilterFunc, showClassLeader, classesToShowLeader);

            BindingSource.ResumeBinding();
            this.ResumeLayout();

            this.RefreshAllDeltaRows();

            try
            {
                // The saved row is restored only if it still exists after filtering. For example,
                // row 12 is dropped when only 5 rows remain, which leaves the scroll position
                // where the grid put it.
                if (firstRow >= 0 && firstRow < this.RowCount)
                {
                    this.FirstDisplayedScrollingRowIndex = firstRow;
                }
            }
            catch (Exception anError)
            {
                logger.Error(anError, "{C126BA6D-F2DC-41FE-BD64-FDBB6C231270}", "Error applying filter to Best Sector Scoreboard control");
            }
        }

        /// <summary>
        /// Maps each car in myList to an HTML colour string. Dictionary.Add throws if two
        /// containers share a CarID.
        /// </summary>
        public Dictionary<string, string> GetCarColourDictionaryForReport()
        {
            Dictionary<string, string> carColourDictionary = new Dictionary<string, string>();
            foreach (BestSectorScoreboardDataContainer c in myList)
            {
                carColourDictionary.Add(c.CarID, ColorFunctionsWinForms.GetHTMLOfColour(c.RowColour));
            }
            return carColourDictionary;
        }

        public List<string> GetHighlightedCars()
        {
            List<string> highlightedCars = new List<string>();
            foreach (BestSectorScoreboardDataContainer c in myList)
            {
                if (c.IsRowHightLighted)
                {
                    highlightedCars.Add(c.CarID);
                }
            }

            return highlightedCars;
        }

        /// <summary>
        /// Returns null when the grid has no rows. Otherwise builds one row per car in myList,
        /// keyed by the same "car" and "time" identifiers given to the two column definitions.
        /// </summary>
        public JSONBestSectorScoreboardTable GetBestSectorScoreboardTable(string aTableID)
        {
            if (this.RowCount <= 0) //Ensure the BestSectorScoreboardControl has cars showing on it
            {
                return null;
            }

            List<JSONTableColumnInfo> myColumnInfo = new List<JSONTableColumnInfo>();
            myColumnInfo.Add(new JSONTableColumnInfo("#", ReportingConstants.ColumnTypeEnum.String_, 10.0, "car"));
            myColumnInfo.Add(new JSONTableColumnInfo(mySectorName, ReportingConstants.ColumnTypeEnum.Number, 10.0, "time"));

            List<Dictionary<string, object>> myRowsData = new List<Dictionary<string, object>>();
            foreach (BestSectorScoreboardDataContainer item in myList)
            {
                Dictionary<string, object> carRow = new Dictionary<string, object>();
                Dictionary<string, string> highlightInfo = new Dictionary<string, string>();
                carRow.Add("highlightCells", highlightInfo);

                carRow.Add("car", item.CarID);
                // The time is written with the invariant culture, so the decimal separator does
                // not depend on the machine's locale.
                carRow.Add("time", item.SectorTime.ToString(System.Globalization.CultureInfo.InvariantCulture));
                // Each row gets a class made of the table ID and the car ID, for example "tbl1_42"
                // for table tbl1 and car 42.
                carRow.Add("DT_RowClass", aTableID + "_" + item.CarID);
                // A colour is added to highlightCells only when the time is shown as a delta.
                // Otherwise highlightCells stays an empty dictionary.
                if ((item.SectorTime.DeltaValueDisplayMode != TimeDataType.eDeltaValueDisplayMode.None))
                {
                    highlightInfo.Add("time", ColorFunctionsWinForms.GetHTMLOfColour(item.SectorTime.GetColourForDelta()));
                }

                myRowsData.Add(carRow);
            }

            string startingOrder;
            if (myList.SortDirection == ListSortDirection.Ascending)
            {
                startingOrder = "asc";
            }
            else
            {
                startingOrder = "desc";
            }

            // Index 1 is the time column in myColumnInfo, so the exported table starts sorted by
            // time in the same direction as this grid.
            int startingColumn = 1;
            JSONBestSectorScoreboardTable options = new JSONBestSectorScoreboardTable(myRowsData, myColumnInfo, startingColumn, startingOrder);

            return options;
        }

        /// <summary>
        /// Sorts the list again first, then repaints at once: Refresh invalidates the control and
        /// Update processes the pending paint immediately.
        /// </summary>
        public void RefreshScoreboard()
        {
            myList.RefreshSort();
            this.Refresh();
            this.Update();
        }

    }
}
