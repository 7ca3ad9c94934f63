/*
 * Shows timing scoreboard data in a DataGridView bound, through a BindingSource, to an
 * AdvBindingList of identifiable items. The ColumnInformation list myListOfColumns is the lasting
 * record of every column: its name, display positions, width, visibility and delta settings.
 * AddColumnsAfterNewDataSource rebuilds the grid columns from that record whenever the data source
 * changes or a layout is loaded. Columns named like "List[i]" map to elements of list properties,
 * and CheckSectorList deactivates or adds such entries as sectors appear or disappear. Value
 * updates go through the UpdateTimeDataTypeValue family, which recomputes deltas and marks changed
 * columns, and a WinForms timer then repaints those columns, re-sorts and renumbers rows. Cell
 * colours come from GetCellFormatColours, which also feeds the JSON export, and layout and row
 * state round-trip through SaveToXML and LoadFromXML.
 */
using BeldeVel.Core.NETFramework.Helpers;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.WinForms.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public partial class ScoreboardDGV<T> : HHDataGridView
        where T : IIdentifiableDataContainer
    {
        /// <summary>
        /// Shared logger; each catch block in the class writes through it with a fixed identifier
        /// string and a message.
        /// </summary>
        private static readonly BeldeVel.Core.NETStandard.Logging.ExtendedLogger logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<BeldeVel.Core.NETStandard.Logging.ExtendedLogger>();

        /// <summary>
        /// Set by HandleListChangedEvent when an item is added and cleared on every timer tick; in
        /// smart-update mode it forces a RefreshSort on the next tick even when no sort column
        /// value changed.
        /// </summary>
        private bool _rowsAdded = false;

        /// <summary>
        /// Supplies category colours for the "Category" column and the JSON export; stays null when
        /// the grid is built with the colour-function constructor.
        /// </summary>
        protected BasicUICarManager myUICarManager;
        /// <summary>
        /// Category colour lookup that GetCellFormatColours prefers over myUICarManager when both
        /// are present.
        /// </summary>
        protected Func<string, Color> _getCategoryColourFunc;
        /// <summary>
        /// Sits between myList and the grid; ResetBS disposes it and assigns a new instance, so the
        /// BindingSource property returns whichever instance is current.
        /// </summary>
        protected BindingSource myBs = new BindingSource();
        /// <summary>
        /// Row state keyed by ItemID (highlight flag and height), kept across rebinds and written
        /// to XML so highlights can be restored for items added later.
        /// </summary>
        protected Dictionary<string, RowInformation> myListOfRows = new Dictionary<string, RowInformation>();
        /// <summary>
        /// Names of columns whose values changed since the last tick; filled by NotifyColumnChanged
        /// and emptied by HandleTimerTick after it repaints.
        /// </summary>
        private HashSet<string> myListOfColumnsUpdated = new HashSet<string>();
        /// <summary>
        /// Layout record for every known column, including hidden columns and deactivated sector
        /// entries that have no grid column; int.MaxValue in an index means the entry is not
        /// placed.
        /// </summary>
        protected List<ColumnInformation> myListOfColumns = new List<ColumnInformation>();
        /// <summary>
        /// Default header texts read from DefaultColumnNames.txt, keyed by property name, or by
        /// list name without the index for list columns.
        /// </summary>
        protected Dictionary<string, string> myColumnNamesFromFile = new Dictionary<string, string>();
        protected AdvBindingList<T> myList;
        /// <summary>
        /// When true, a click on the current sort column restarts at ascending instead of toggling;
        /// every header click sets it back to false.
        /// </summary>
        private bool _isCustomSort;
        /// <summary>
        /// Column of the previous header-click sort, autosized together with the new sort column
        /// when sort glyphs are drawn; starts at 0.
        /// </summary>
        private int _previousSortColumnIndex;
        /// <summary>
        /// Only used to build temporary file names in ResetBS.
        /// </summary>
        private Random rand = new Random();
        /// <summary>
        /// Created only when a constructor is asked for timer refresh.
        /// </summary>
        private System.Windows.Forms.Timer myTimer;
        #region User options variables

        /// <summary>
        /// Header text given to sector-list columns that are created without any stored layout.
        /// </summary>
        private string myDefaultNameForSectorListColumn;
        /// <summary>
        /// Substituted for the \x header escape; this and the next three fields stay 0 until
        /// HandleOptionsUIMessage sets them, and headers are re-expanded only then.
        /// </summary>
        private int myBestXAvgLapsCount;
        /// <summary>
        /// Substituted for the \% escape, with a percent sign appended.
        /// </summary>
        private int myBestXPercentAvgLapsCount;
        /// <summary>
        /// Substituted for the \m escape.
        /// </summary>
        private int myBestXInMovingCount;
        /// <summary>
        /// Substituted for the \w escape.
        /// </summary>
        private int myMovingWindowSize;
        /// <summary>
        /// When true, ticks repaint only columns reported through NotifyColumnChanged or whose
        /// TimeDataType values ask for a repaint; when false, every displayed column is repainted
        /// on every tick.
        /// </summary>
        private bool mySmartColumnUpdatingIsEnabled;
        /// <summary>
        /// Set by ForceScoreboardRedraw, by scrolling and by delta changes; makes the next
        /// smart-mode tick repaint everything and re-sort, after which it is cleared.
        /// </summary>
        private bool myFullRefreshRequired = false;

        #endregion


        #region public variables

        /// <summary>
        /// Backing field for ShowRowNumbers; SetDGV_Style and every timer tick read it too.
        /// </summary>
        private bool myShowRowNumbers;

        /// <summary>
        /// Set by HighlightAllRows and saved to XML; while true, added items start highlighted, and
        /// un-highlighting any single row clears it.
        /// </summary>
        public bool AreAllRowsHighlighted { get; set; }
        /// <summary>
        /// While true, HandleRowsAdded skips AutoResizeRows, so bulk loads do not resize rows after
        /// each insertion.
        /// </summary>
        public bool MyIsBulkImport { get; set; }

        public event RowHighlightChangedEventHandler RowHighlightChanged;
        public event DeltaModeChangedEventHandler DeltaModeChanged;

        /// <summary>
        /// Exposes the current BindingSource, which ResetBS replaces.
        /// </summary>
        public BindingSource BindingSource
        {
            get { return myBs; }
        }

        /// <summary>
        /// Turning numbers on writes 1-based positions into the row headers and turning them off
        /// blanks them; because sorting moves rows, the timer rewrites the numbers on every tick.
        /// </summary>
        public bool ShowRowNumbers
        {
            get { return myShowRowNumbers; }
            set
            {
                base.RowHeadersVisible = value;
                myShowRowNumbers = value;

                if (myShowRowNumbers)
                {
                    foreach (DataGridViewRow dR in this.Rows)
                    {
                        dR.HeaderCell.Value = string.Format("{0}", dR.Index + 1);
                    }

                }
                else
                {
                    foreach (DataGridViewRow dR in this.Rows)
                    {
                        dR.HeaderCell.Value = string.Empty;
                    }

                }
            }
        }

        private Type _customItemType;

        #endregion

        #region constructor

        /// <summary>
        /// Builds a grid that takes category colours from a car manager. ShowRowNumbers is set
        /// before Init, when the grid has no rows, so only the header visibility takes effect here.
        /// </summary>
        public ScoreboardDGV(AdvBindingList<T> aList, string aDefaultNameForSectorListColumn, BasicUICarManager aUICarManager, bool aTimerRefreshRequired, bool aShowRowNumbers, bool aSmartColumnUpdatingEnabled)
        {
            ShowRowNumbers = aShowRowNumbers;

            mySmartColumnUpdatingIsEnabled = aSmartColumnUpdatingEnabled;

            myList = aList;
            myDefaultNameForSectorListColumn = aDefaultNameForSectorListColumn;
            myUICarManager = aUICarManager;

            Init(aTimerRefreshRequired);
        }

        /// <summary>
        /// Same as the first constructor, but also records a concrete item type that is used
        /// instead of T for reflection and interface tests.
        /// </summary>
        public ScoreboardDGV(AdvBindingList<T> aList, string aDefaultNameForSectorListColumn, BasicUICarManager aUICarManager, bool aTimerRefreshRequired, bool aShowRowNumbers, bool aSmartColumnUpdatingEnabled, Type customItemType)
        {
            _customItemType = customItemType;
            ShowRowNumbers = aShowRowNumbers;

            mySmartColumnUpdatingIsEnabled = aSmartColumnUpdatingEnabled;

            myList = aList;
            myDefaultNameForSectorListColumn = aDefaultNameForSectorListColumn;
            myUICarManager = aUICarManager;

            Init(aTimerRefreshRequired);
        }

        /// <summary>
        /// Variant that colours the Category column through a function; myUICarManager is left
        /// null.
        /// </summary>
        public ScoreboardDGV(AdvBindingList<T> aList, string aDefaultNameForSectorListColumn, Func<string, Color> aGetCategoryColourFunc, bool aTimerRefreshRequired, bool aShowRowNumbers, bool aSmartColumnUpdatingEnabled)
        {
            ShowRowNumbers = aShowRowNumbers;
            mySmartColumnUpdatingIsEnabled = aSmartColumnUpdatingEnabled;

            myList = aList;
            myDefaultNameForSectorListColumn = aDefaultNameForSectorListColumn;
            _getCategoryColourFunc = aGetCategoryColourFunc;

            Init(aTimerRefreshRequired);
        }

        #endregion

        #region private functions

        /// <summary>
        /// Type used for property reflection and for the IHighlightRow and IFilterableItem checks:
        /// the custom type when one was given, otherwise T.
        /// </summary>
        private Type GetItemType()
        {
            if (_customItemType == null)
            {
                return typeof(T);
            }
            else
            {
                return _customItemType;
            }
        }

        #region Init/Dispose

        /// <summary>
        /// Wires the events, styles the grid and binds the list. Handlers are attached before
        /// DataSource is set, so the DataSourceChanged event triggers AddColumnsAfterNewDataSource
        /// and builds the first set of columns. The default-name file is read before that so the
        /// new columns can use its texts.
        /// </summary>
        private void Init(bool aTimerRefreshRequired)
        {
            this.VisibleChanged += ScoreboardDGV_VisibleChanged;
            this.MouseUp += ScoreboardDGV_MouseUp;
            this.KeyUp += ScoreboardDGV_KeyUp;

            // Reduces flicker from the frequent column invalidations.
            DoubleBuffered = true;
            ReadDefaultColumnNamesFile();
            SetDGV_Style();

            //Events
			this.CellFormatting += CellFormatHandler;
            this.CellMouseClick += CellClickHandler;
            this.CellMouseDoubleClick += CellDoubleClickHandler;
            // ItemAdded events from the list apply the unit settings, deltas and highlight state
            // to each new item.
            myList.ListChanged += HandleListChangedEvent;
            this.ColumnDisplayIndexChanged += HandleColumnDisplayIndexChanged;
            this.ColumnWidthChanged += HandleColumnWidthChanged;
            this.DataSourceChanged += AddColumnsAfterNewDataSource;
            this.RowHeightChanged += HandleRowHeightChanged;
            this.RowsAdded += HandleRowsAdded;
            this.DataError += HandleDataError;
            this.SelectionChanged += ScoreboardDGV_SelectionChanged;

            //Set Connections
            myBs.DataSource = myList;
            // AutoGenerateColumns is off (SetDGV_Style), so the columns produced by this
            // assignment come from the DataSourceChanged handler.
            this.DataSource = myBs;

            // Copies the list's current sort direction into the grid's header glyph state.
            UpdateDGVSortDirection();

            // Finds the built-in horizontal scroll bar among the grid's child controls, so
            // horizontal scrolling repaints the columns that come into view.
            foreach (Control c in Controls)
            {
                if (c is System.Windows.Forms.HScrollBar)
                {
                    (c as System.Windows.Forms.HScrollBar).Scroll += HandleScrollEvent;
                }
            }

            if (aTimerRefreshRequired)
            {
                myTimer = new System.Windows.Forms.Timer();
                // 1000 ms plus a random offset drawn from RandomNumberGenerator.GetRandomNumber(0,
                // 200).
                myTimer.Interval = 1000 + RandomNumberGenerator.GetRandomNumber(0, 200);
                // Attached only here, so as wired the dispose handler runs only when a timer
                // exists.
                this.Disposed += HandleDispose;
                myTimer.Tick += HandleTimerTick;
                myTimer.Start();
            }

            if (AutoSizeColumnsEachRefresh)
            {
                AutoResizeColumns();
            }

        }

        /// <summary>
        /// Applies one font to cells, column headers and row headers, then resizes columns, rows
        /// and the header height to fit it.
        /// </summary>
        public void UpdateScoreboardFont(Font aFont)
        {
            this.DefaultCellStyle.Font = aFont;
            this.ColumnHeadersDefaultCellStyle.Font = aFont;
            this.RowHeadersDefaultCellStyle.Font = aFont;

            this.AutoResizeColumns();
            this.AutoResizeRows();
            this.AutoResizeColumnHeadersHeight();
        }

        /// <summary>
        /// Both timer methods expect the grid to have been constructed with timer refresh, because
        /// only then is myTimer created.
        /// </summary>
        public void StopRefreshTimer()
        {
            myTimer.Stop();
        }
        public void StartRefreshTimer()
        {
            myTimer.Start();
        }

        /// <summary>
        /// Attaching any DataError handler stops DataGridView from showing its default error
        /// dialog; the empty body discards the error.
        /// </summary>
        private void HandleDataError(object sender, DataGridViewDataErrorEventArgs e)
        {
            
        }

        /// <summary>
        /// Unhooks and disposes the refresh timer when the grid is disposed.
        /// </summary>
        protected virtual void HandleDispose(object sender, EventArgs e)
        {
            myTimer.Tick -= HandleTimerTick;
            myTimer.Dispose();
        }

        /// <summary>
        /// When true, the repainted columns are autosized to their content on every tick and in
        /// ResetBS.
        /// </summary>
        public bool AutoSizeColumnsEachRefresh { get; set; }
        /// <summary>
        /// Only requests a full repaint and re-sort; the work happens on the next timer tick.
        /// </summary>
        public void ForceScoreboardRedraw()
        {
            myFullRefreshRequired = true;
        }

        /// <summary>
        /// Periodic refresh. In smart mode with no pending full refresh, it invalidates only
        /// displayed columns listed in myListOfColumnsUpdated, plus TimeDataType columns whose
        /// items flag RepaintRequired, and re-sorts only when the sort column changed or rows were
        /// added. A pending full refresh, or smart mode being off, repaints every displayed column
        /// and always re-sorts. All paths then renumber the row headers; an exception is logged and
        /// the rest of the tick is skipped.
        /// </summary>
        private void HandleTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (mySmartColumnUpdatingIsEnabled && myFullRefreshRequired == false)
                {
                    foreach (DataGridViewColumn dgvColumn in Columns)
                    {
                        // Columns reported through NotifyColumnChanged since the last tick.
                        if (dgvColumn.Displayed && myListOfColumnsUpdated.Contains(dgvColumn.Name))
                        {
                            InvalidateColumn(dgvColumn.Index);

                            if (AutoSizeColumnsEachRefresh)
                            {
                              AutoResizeColumn(dgvColumn.Index, DataGridViewAutoSizeColumnMode.AllCells);
                            }
                            
                        } else if (dgvColumn.Displayed && typeof(TimeDataType).IsAssignableFrom(dgvColumn.ValueType))
                        {
                            // A TimeDataType column that was not reported by name still repaints
                            // when any item's value in it raised RepaintRequired. The flag is
                            // reset here so each request repaints once. Every item is scanned, so
                            // the cost grows with rows times such columns.
                            bool RepaintRequired = false;

                            foreach (T aContainer in myList)
                            {
                                TimeDataType tdt = GetTimeDataTypeVariable(dgvColumn.DataPropertyName, aContainer);

                                if (tdt != null && tdt.RepaintRequired)
                                {
                                    RepaintRequired = true;
                                    tdt.RepaintRequired = false;
                                }
                            }

                            if (RepaintRequired)
                            {
                                InvalidateColumn(dgvColumn.Index);
                            }

                        }
                    }

                    // SortString holds the property the list sorts by; a change in that column, or
                    // a newly added row, can change the order.
                    if (myListOfColumnsUpdated.Contains(myList.SortString) || _rowsAdded)
                    {
                        myList.RefreshSort();
                    }

                    _rowsAdded = false;

                    // Emptied after use, so the next tick only sees new notifications.
                    myListOfColumnsUpdated.Clear();

                }
                else if (mySmartColumnUpdatingIsEnabled && myFullRefreshRequired == true)
                {
                    // Full refresh after ForceScoreboardRedraw, scrolling or delta changes;
                    // clearing the flag afterwards returns the following ticks to selective
                    // repainting.
                    foreach (DataGridViewColumn dgvColumn in Columns)
                    {
                        if (dgvColumn.Displayed)
                        {
                            InvalidateColumn(dgvColumn.Index);

                            if (AutoSizeColumnsEachRefresh)
                            {
                                AutoResizeColumn(dgvColumn.Index);
                            }
                            
                        }
                    }

                    myList.RefreshSort();
                    _rowsAdded = false;
                    myListOfColumnsUpdated.Clear();
                    myFullRefreshRequired = false;
                }
                else
                {
                    // Without smart updating, every tick is a full repaint and re-sort.
                    foreach (DataGridViewColumn dgvColumn in Columns)
                    {
                        if (dgvColumn.Displayed)
                        {
                            InvalidateColumn(dgvColumn.Index);

                            if (AutoSizeColumnsEachRefresh)
                            {
                                AutoResizeColumn(dgvColumn.Index);
                            }
                        }
                    }

                    myList.RefreshSort();
                    _rowsAdded = false;
                    myListOfColumnsUpdated.Clear();
                    myFullRefreshRequired = false;
                }

                // Sorting may have moved rows, so the header numbers are rewritten by position.
                if (myShowRowNumbers)
                {
                    foreach (DataGridViewRow dR in this.Rows)
                    {
                        dR.HeaderCell.Value = string.Format("{0}", dR.Index + 1);
                    }

                }

            }
            catch (Exception ex)
            {
                logger.Error(ex, "{AAA92041-587D-4D70-B125-128BCE6DDD5E}", "Unexpected exception in ScoreboardDGV.HandleTimerTick");
            }
        }

        /// <summary>
        /// Gathers per-column settings for an options dialog, plus the item IDs in the list's
        /// current order. Columns of the same list share a group number: the key is ListName plus
        /// SectorType when SectorType is non-negative, otherwise ListName alone, and a random
        /// number is drawn the first time a key is seen. Non-list columns get -1.
        /// </summary>
        public ColumnOptionsFormParameters GetColumnOptionsFormParameters()
        {
            List<ScoreboardColumnOptions> listOfOptions = new List<ScoreboardColumnOptions>();

            int columnCounter = 0;
            Dictionary<string, int> sectorListLookup = new Dictionary<string, int>();

            int i;
            foreach (var item in myListOfColumns)
            {              
                // Reset on each pass, so non-list columns report -1.
                i = -1;

                if (item.IsListColumn)
                {
                    if (item.SectorType >= 0)
                    {
                        // Example: two "Sectors" columns with the same SectorType both receive the
                        // number stored under "Sectors" followed by that type's name.
                        if (!sectorListLookup.TryGetValue(item.ListName + item.SectorType.ToString(), out i))
                        {
                            i = RandomNumberGenerator.GetRandomNumber();
                            sectorListLookup.Add((item.ListName + item.SectorType.ToString()), i);
                        }
                    } else
                    {
                        if (!sectorListLookup.TryGetValue(item.ListName, out i))
                        {
                            i = RandomNumberGenerator.GetRandomNumber();
                            sectorListLookup.Add((item.ListName), i);
                        }
                    }
                }

                // The expanded header text is filled only when the stored display name contains
                // escapes; plain names leave it empty.
                string displayName = "";

                if (item.ColumnDisplayName.Contains('\\'))
                {
                    displayName = GetColumnHeaderTextFromEscapedText(item.ColumnDisplayName, item.ColumnName);
                }

                // Default text from DefaultColumnNames.txt when an entry exists, otherwise the
                // property name.
                string defaultName = item.ColumnName;

                if (myColumnNamesFromFile.ContainsKey(item.ColumnName))
                {
                    defaultName = myColumnNamesFromFile[item.ColumnName];
                }

                // The final flag reports whether the grid currently has this column; deactivated
                // sector entries report false.
                listOfOptions.Add(new ScoreboardColumnOptions(item.IsColumnVisible, item.ColumnDisplayName, defaultName, columnCounter, item.DesiredColumnDisplayIndex, displayName, i, item.ColumnName, item.DeltaMode > TimeDataType.eDeltaValueDisplayMode.None
                                                                , item.IsDeltaAble, item.DeltaReference, this.Columns.Contains(item.ColumnName)));
                columnCounter++;
            }

            List<string> carNumbers = new List<string>();

            foreach (T aRow in myList)
            {
                carNumbers.Add(((IIdentifiableDataContainer)aRow).ItemID);
            }

            return new ColumnOptionsFormParameters() { ScoreboardColumnOptions = listOfOptions, CarNumbers = carNumbers };
        }

        /// <summary>
        /// Applies dialog results to the column whose name matches: the chosen order becomes both
        /// desired and actual position, and visibility and display name are copied. For delta-able
        /// columns, delta on with a non-empty reference sets absolute mode against that reference,
        /// delta off clears it, and delta on with an empty reference leaves it unchanged. The grid
        /// is then re-laid out and fully repainted on the next tick.
        /// </summary>
        public void UpdateColumnOptions(ColumnOptionsFormParameters ColumnOptionsFormParameters)
		{
            foreach (ScoreboardColumnOptions aColumnOption in ColumnOptionsFormParameters.ScoreboardColumnOptions)
            {
                foreach (ColumnInformation col in myListOfColumns)
                {
                    if (aColumnOption.ColumnName == col.ColumnName)
                    {
                        col.DesiredColumnDisplayIndex = aColumnOption.ColumnOrder;
                        col.ActualColumnDisplayIndex = aColumnOption.ColumnOrder;
                        col.IsColumnVisible = aColumnOption.ColumnVisible;
                        col.ColumnDisplayName = aColumnOption.ColumnDisplayName;

                        if (col.IsDeltaAble)
                        {
                            if (aColumnOption.IsInDelta && aColumnOption.DeltaReference != "")
                            {
                                SetColumnToDelta(col.ColumnName, aColumnOption.DeltaReference, TimeDataType.eDeltaValueDisplayMode.Absolute);
                                col.DeltaMode = TimeDataType.eDeltaValueDisplayMode.Absolute;
                                col.DeltaReference = aColumnOption.DeltaReference;
						    }
						    else if (!aColumnOption.IsInDelta)
						    {
                                ClearDeltaFromColumn(col.ColumnName);
                                col.DeltaMode = TimeDataType.eDeltaValueDisplayMode.None;
                            }
                        }

                        // Only the first column with a matching name receives the option.
                        break;
                    }
                }
            }

            // Pushes the edited record onto the grid columns with the index and width handlers
            // detached.
            ApplyColumnInformationToAllColumns();
            ForceScoreboardRedraw();
        }

        /// <summary>
        /// Re-applies the black or white background when something changes it; the handler detaches
        /// itself around the assignment so the assignment does not re-enter it.
        /// </summary>
        private void HandleBackgroundColorChanged(object sender, EventArgs e)
        {
            this.BackgroundColorChanged -= HandleBackgroundColorChanged;
            this.BackgroundColor = (BlackBackground ? Color.Black : Color.White);
            this.BackgroundColorChanged += HandleBackgroundColorChanged;
        }

        /// <summary>
        /// Double clicks go through the same handler; Clicks is then 2, which selects the highlight
        /// and delta branches.
        /// </summary>
        protected void CellDoubleClickHandler(object sender, DataGridViewCellMouseEventArgs e)
        {
            CellClickHandler(sender, e);
        }

        /// <summary>
        /// Repaints the visible columns after horizontal scrolling and flags a full refresh, so the
        /// next tick also autosizes and re-sorts.
        /// </summary>
        public void HandleScrollEvent(object sender, ScrollEventArgs e)
        {
            foreach (DataGridViewColumn dgvColumn in Columns)
            {
                if (dgvColumn.Displayed)
                {
                    InvalidateColumn(dgvColumn.Index);
                }
            }

            myFullRefreshRequired = true;
        }

        /// <summary>
        /// Fires when a column's display index changes while the handler is attached; programmatic
        /// layout changes detach it first. If the stored actual index differs from the grid, all
        /// stored positions are re-read from the grid.
        /// </summary>
        private void HandleColumnDisplayIndexChanged(object sender, DataGridViewColumnEventArgs e)
        {
            ColumnInformation aColInfo = GetColumnInformationFromColumnName(e.Column.Name);

            if (aColInfo != null)
            {
                if (aColInfo.ActualColumnDisplayIndex != e.Column.DisplayIndex)
                {
                    SetActualIndices();
                }
            }
        }

        /// <summary>
        /// Takes the grid's current display index as both actual and desired position for every
        /// column the grid has. Entries without a grid column get actual int.MaxValue and keep
        /// their desired index, and the record is then re-sorted.
        /// </summary>
        private void SetActualIndices()
        {
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                if (this.Columns.Contains(aColInfo.ColumnName))
                {
                    aColInfo.ActualColumnDisplayIndex = this.Columns[aColInfo.ColumnName].DisplayIndex;
                    aColInfo.DesiredColumnDisplayIndex = this.Columns[aColInfo.ColumnName].DisplayIndex;
                } else
                {
                    aColInfo.ActualColumnDisplayIndex = int.MaxValue;
                }
            }

            SortColumnInfoList();
        }

        /// <summary>
        /// Linear search; returns null when no column has that name.
        /// </summary>
        private ColumnInformation GetColumnInformationFromColumnName(string aColName)
        {
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                if (aColInfo.ColumnName == aColName)
                {
                    return aColInfo;
                }
            }

            return null;
        }

        /// <summary>
        /// Lists the distinct list names of properties whose name resolves to a SectorList2 on the
        /// sample item; lists of other types are skipped.
        /// </summary>
        private List<string> GetAllSectorLists(PropertyDescriptorCollection aListOfProps)
        {
            List<string> listOfLists = new List<string>();

            foreach (PropertyDescriptor aProp in aListOfProps)
            {
                if (GetSectorListByColumnName(aProp.Name) != null && !listOfLists.Contains(GetListNameFromColumnName(aProp.Name)))
                {
                    listOfLists.Add(GetListNameFromColumnName(aProp.Name));
                }
            }

            return listOfLists;
        }
        /// <summary>
        /// Estimates display positions for a sector column added to an expanded list. It keeps only
        /// columns of the requested sector type that have a usable index, and records the actual
        /// indices of lower-type sector columns as slots to skip. With a column for the same sector
        /// number it returns one past the highest placed index; otherwise it extrapolates from the
        /// first or the last two columns, or steps one past a single column. The first call uses
        /// actual indices and, when nothing remains, retries on desired indices; if that also finds
        /// nothing it returns null.
        /// </summary>
        private EstimatedInformationForColumn GetNewListIndexForExpandedList(eSectorTypes aPriority, int aSectorIndex, List<ColumnInformation> aSafeListOfCols, bool firstCall)
        {
            List<ColumnInformation> listOfCols_sorted = new List<ColumnInformation>();

            foreach (var item in aSafeListOfCols)
            {
                // The sort and removals below act on this new list, not on the caller's.
                listOfCols_sorted.Add(item.Clone());
            }

            List<int> listOfExclusions = new List<int>();

            listOfCols_sorted.Sort(new ColumnInformationComparer());


            List<ColumnInformation> listOfColsToRemove = new List<ColumnInformation>();


            for (int i = listOfCols_sorted.Count - 1; i >= 0; i--)
            {
                // A column is removed when it has another sector type, or when its index is within
                // 1000 of int.MaxValue: on the first call only hidden columns with such an actual
                // index are removed, on the second call any column with such a desired index.
                if ((!listOfCols_sorted[i].IsColumnVisible && listOfCols_sorted[i].ActualColumnDisplayIndex >= int.MaxValue - 1000 && firstCall) || (listOfCols_sorted[i].DesiredColumnDisplayIndex >= int.MaxValue - 1000 && !firstCall) || listOfCols_sorted[i].SectorType != aPriority)
                {
                    // A removed column of a lower, non-negative sector type that still has a
                    // usable index occupies a slot the new column must not take, so its actual
                    // index is excluded.
                    if (((listOfCols_sorted[i].ActualColumnDisplayIndex < int.MaxValue - 1000 && firstCall) || (listOfCols_sorted[i].DesiredColumnDisplayIndex < int.MaxValue - 1000 && !firstCall)) && listOfCols_sorted[i].SectorType < aPriority && listOfCols_sorted[i].SectorType >= 0)
                    {
                        listOfExclusions.Add(listOfCols_sorted[i].ActualColumnDisplayIndex);
                    }

                    listOfColsToRemove.Add(listOfCols_sorted[i]);
                }                
            }

            foreach (var item in listOfColsToRemove)
            {
                listOfCols_sorted.Remove(item);
            }

            //if at the end of the above, there is already a column for the same sector, we can just take the actual index of that column and use that as our new point
            if (listOfCols_sorted.Any(x => x.SectorNumber == aSectorIndex))
            {
                ColumnInformation aColInfo = listOfCols_sorted.First(x => x.SectorNumber == aSectorIndex);

                // Example: remaining placed actual indices 4, 5 and 6 give 7; if 7 is excluded the
                // result becomes 8.
                int newIndex = aColInfo.ActualColumnDisplayIndex;

                if (listOfCols_sorted.Where(x => x.ActualColumnDisplayIndex != int.MaxValue).Any())
                {
                    newIndex = listOfCols_sorted.Where(x => x.ActualColumnDisplayIndex != int.MaxValue).Select(x => x.ActualColumnDisplayIndex).Max() + 1;
                }

                while (listOfExclusions.Contains(newIndex))
                {
                    newIndex++;
                }

                // Desired index, delta settings, visibility and display name are copied from the
                // column of the same sector number.
                return new EstimatedInformationForColumn(newIndex, aColInfo.DesiredColumnDisplayIndex, aColInfo.DeltaMode, aColInfo.DeltaReference, aColInfo.IsColumnVisible, aColInfo.ColumnDisplayName);
            }
            else
            {
                //when we arrive here, we check if there are any sectors left in the list
                //if yes, we base our indexing on those

                if (listOfCols_sorted.Count > 1)
                {
                    // Step used to reach beyond the first or last remaining column.
                    int sectorDifferential = 0;

                    // The new sector number lies before the first remaining column.
                    if (aSectorIndex < listOfCols_sorted[0].SectorNumber)
                    {
                        if (firstCall)
                        {
                            // Example: with the first two remaining columns at actual 5 and 6, the
                            // differential is 5 - 6 + 1 = 0 and the estimate is 5. The desired
                            // index returned is 0, but CheckSectorList uses Index for both
                            // positions whenever Index is placed.
                            sectorDifferential = listOfCols_sorted[0].ActualColumnDisplayIndex - listOfCols_sorted[1].ActualColumnDisplayIndex + 1;
                            return new EstimatedInformationForColumn(listOfCols_sorted[0].ActualColumnDisplayIndex + sectorDifferential, 0, listOfCols_sorted[0].DeltaMode, listOfCols_sorted[0].DeltaReference, listOfCols_sorted[0].IsColumnVisible, listOfCols_sorted[0].ColumnDisplayName);
                        } else
                        {
                            sectorDifferential = listOfCols_sorted[0].DesiredColumnDisplayIndex - listOfCols_sorted[1].DesiredColumnDisplayIndex + 1;
                            return new EstimatedInformationForColumn(listOfCols_sorted[0].ActualColumnDisplayIndex, listOfCols_sorted[0].DesiredColumnDisplayIndex + sectorDifferential, listOfCols_sorted[0].DeltaMode, listOfCols_sorted[0].DeltaReference, listOfCols_sorted[0].IsColumnVisible, listOfCols_sorted[0].ColumnDisplayName);
                        }

                    }
                    else
                    {
                        //when we arrive here, we know it's greater than
                        int sectorChange = listOfCols_sorted[listOfCols_sorted.Count - 1].SectorNumber - listOfCols_sorted[listOfCols_sorted.Count - 2].SectorNumber;
                         
                        // The new sector lies after the others: the estimate is the second-to-last
                        // index plus the last step times the number of sector steps, using integer
                        // division. Example: sectors 2 and 3 at actual 10 and 11 and new sector 5
                        // give step 1, change 1, and 10 + 1 * 3 = 13.
                        if (firstCall)
                        {
                            sectorDifferential = listOfCols_sorted[listOfCols_sorted.Count - 1].ActualColumnDisplayIndex - listOfCols_sorted[listOfCols_sorted.Count - 2].ActualColumnDisplayIndex;
                            return new EstimatedInformationForColumn(listOfCols_sorted[listOfCols_sorted.Count - 2].ActualColumnDisplayIndex + (sectorDifferential * ((aSectorIndex - listOfCols_sorted[listOfCols_sorted.Count - 2].SectorNumber) / sectorChange)), 0, listOfCols_sorted[listOfCols_sorted.Count - 1].DeltaMode, listOfCols_sorted[listOfCols_sorted.Count - 1].DeltaReference, listOfCols_sorted[listOfCols_sorted.Count - 1].IsColumnVisible, listOfCols_sorted[listOfCols_sorted.Count - 1].ColumnDisplayName);
                        } else
                        {
                            // Same extrapolation on desired indices; the actual index is returned
                            // as int.MaxValue, so the column is positioned by its desired index
                            // only.
                            sectorDifferential = listOfCols_sorted[listOfCols_sorted.Count - 1].DesiredColumnDisplayIndex - listOfCols_sorted[listOfCols_sorted.Count - 2].DesiredColumnDisplayIndex;
                            int newValue = listOfCols_sorted[listOfCols_sorted.Count - 2].DesiredColumnDisplayIndex + (sectorDifferential * ((aSectorIndex - listOfCols_sorted[listOfCols_sorted.Count - 2].SectorNumber) / sectorChange));
                            return new EstimatedInformationForColumn(int.MaxValue, newValue, listOfCols_sorted[listOfCols_sorted.Count - 1].DeltaMode, listOfCols_sorted[listOfCols_sorted.Count - 1].DeltaReference, listOfCols_sorted[listOfCols_sorted.Count - 1].IsColumnVisible, listOfCols_sorted[listOfCols_sorted.Count - 1].ColumnDisplayName);
                        }
                    }
                }
                else if (listOfCols_sorted.Count == 1)
                {
                    // With one remaining column the new one goes right after it, skipping excluded
                    // slots.
                    if (firstCall)
                    {
                        int newIndex = listOfCols_sorted[0].ActualColumnDisplayIndex + 1;

                        while (listOfExclusions.Contains(newIndex))
                        {
                            newIndex++;
                        }
                        return new EstimatedInformationForColumn(newIndex, 0, listOfCols_sorted[0].DeltaMode, listOfCols_sorted[0].DeltaReference, listOfCols_sorted[0].IsColumnVisible, listOfCols_sorted[0].ColumnDisplayName);
                    }
                    else
                    {
                        int newIndex = listOfCols_sorted[0].DesiredColumnDisplayIndex + 1;

                        while (listOfExclusions.Contains(newIndex))
                        {
                            newIndex++;
                        }
                        return new EstimatedInformationForColumn(int.MaxValue, newIndex, listOfCols_sorted[0].DeltaMode, listOfCols_sorted[0].DeltaReference, listOfCols_sorted[0].IsColumnVisible, listOfCols_sorted[0].ColumnDisplayName);
                    }
                }
                else
                {
                    //if the list doesn't contain any sectors
                    if (firstCall)
                    {
                        // No column of this type has a usable actual index, so the estimate is
                        // retried on desired indices.
                        return GetNewListIndexForExpandedList(aPriority, aSectorIndex, aSafeListOfCols, false);
                    } else
                    {
                        return null;
                    }

                }
            }
        }

        /// <summary>
        /// Moves both positions of later sector columns of one list up by one; later means a higher
        /// sector type, or the same type with a higher sector number. Positions at int.MaxValue
        /// stay as they are.
        /// </summary>
        private void Increment(List<ColumnInformation> aSafeList, string aListName, int aPriority, int aSectorIndex)
        {
            foreach (ColumnInformation aCol in aSafeList)
            {
                if (aCol.IsListColumn && aCol.ListName == aListName && ((int)aCol.SectorType > aPriority || ((int)aCol.SectorType == aPriority && aCol.SectorNumber > aSectorIndex)))
                {
                    if (aCol.ActualColumnDisplayIndex != int.MaxValue)
                    {
                        aCol.ActualColumnDisplayIndex += 1;
                    }
                    if (aCol.DesiredColumnDisplayIndex != int.MaxValue)
                    {
                        aCol.DesiredColumnDisplayIndex += 1;
                    }
                }
            }
        }

        /// <summary>
        /// Same shift as Increment, and also raises the index in each shifted column's name by one,
        /// e.g. "Sectors[4]" becomes "Sectors[5]".
        /// </summary>
        private void IncrementWithListName(List<ColumnInformation> aSafeList, string aListName, int aPriority, int aSectorIndex)
        {
            foreach (ColumnInformation aCol in aSafeList)
            {
                if (aCol.IsListColumn && aCol.ListName == aListName && ((int)aCol.SectorType > aPriority || ((int)aCol.SectorType == aPriority && aCol.SectorNumber > aSectorIndex)))
                {
                    if (aCol.ActualColumnDisplayIndex != int.MaxValue)
                    {
                        aCol.ActualColumnDisplayIndex += 1;
                    }
                    if (aCol.DesiredColumnDisplayIndex != int.MaxValue)
                    {
                        aCol.DesiredColumnDisplayIndex += 1;
                    }

                    aCol.ColumnName = IncrementListIndexInName(aCol.ColumnName, 1);
                }
            }
        }

        /// <summary>
        /// Makes room in the list's name indices: every other column of the list whose zero-based
        /// index is at least aColumnIndex is renamed one higher, whatever its sector type. Example:
        /// inserting at 2 turns "Sectors[2]" and "Sectors[3]" into "Sectors[3]" and "Sectors[4]".
        /// Deactivated names parse to -1 and are left alone.
        /// </summary>
        private void IncrementListName(List<ColumnInformation> aSafeList, ColumnInformation aColInfoToIgnore, string aListName, eSectorTypes aPriority, int aColumnIndex)
        {
            foreach (ColumnInformation aCol in aSafeList)
            {
                if (aColInfoToIgnore != aCol && aCol.IsListColumn && aCol.ListName == aListName && GetListIndexFromColumnName(aCol.ColumnName) - 1 >= aColumnIndex)
                {
                    aCol.ColumnName = IncrementListIndexInName(aCol.ColumnName, 1);
                }
            }
        }

        /// <summary>
        /// Counts the active columns of the given list and sector type, i.e. those whose name index
        /// parses.
        /// </summary>
        private int GetNumberOfSectorsInColumnList(List<ColumnInformation> aListOfColumns, string aSectorListName, eSectorTypes aPriority)
        {
            int numOfSectors = 0;

            foreach (ColumnInformation aColInfo in aListOfColumns)
            {
                if (aColInfo.ListName == aSectorListName && aColInfo.SectorType == aPriority && GetListIndexFromColumnName(aColInfo.ColumnName) >= 0)
                {
                    numOfSectors++;
                }
            }

            return numOfSectors;
        }

        /// <summary>
        /// Counts the list's items with the given priority, for comparison with the column count.
        /// </summary>
        private int GetNumberOfSectorsInSectorList(SectorList2 aSectorList, eSectorTypes aPriority)
        {
            int numOfSectors = 0;

            foreach (SectorCorrelationItem aSector in aSectorList)
            {
                if (aSector.SectorPriority == aPriority)
                {
                    numOfSectors++;
                }
            }

            return numOfSectors;
        }

        /// <summary>
        /// Finds the highest zero-based name index among the list's columns of the given sector
        /// type; if that type has none, each lower type is tried in turn. Returns -1 when no type
        /// has any, so the caller's first increment yields index 0.
        /// </summary>
        private int GetAddIndexForNewSectors(List<ColumnInformation> aListOfColumns, string aSectorListName, eSectorTypes aPriority)
        {
            int addIndex = -1;

            //get highest column index in column list of given priority

            while (addIndex < 0 && aPriority >= 0)
            {
                foreach (ColumnInformation aColInfo in aListOfColumns)
                {
                    if (aColInfo.ListName == aSectorListName && aColInfo.SectorType == aPriority)
                    {
                        int aColIndex = GetListIndexFromColumnName(aColInfo.ColumnName) - 1;
                        if (aColIndex > addIndex)
                        {
                            addIndex = aColIndex;
                        }
                    }
                }

                // Steps to the next lower enum value; the loop ends once a column is found or the
                // value drops below zero.
                aPriority--;
            }

            return addIndex;
        }

        /// <summary>
        /// Closes the gap left by a removed entry: each list column whose zero-based name index is
        /// at least aThresholdIndex is renamed one lower. With threshold 3, "Sectors[4]" becomes
        /// "Sectors[3]".
        /// </summary>
        private void CompressAllSectorListIndices(List<ColumnInformation> aListOfColumns, string aSectorListName, int aThresholdIndex)
        {
            foreach (ColumnInformation aColInfo in aListOfColumns)
            {
                if (aColInfo.IsListColumn && aColInfo.ListName == aSectorListName && GetListIndexFromColumnName(aColInfo.ColumnName) - 1 >= aThresholdIndex)
                {
                    aColInfo.ColumnName = IncrementListIndexInName(aColInfo.ColumnName, -1);
                }
            }
        }

        /// <summary>
        /// Reconciles the column record for one sector list with that list's items. The first pass
        /// runs from the last sector type down and deactivates columns for sectors that no longer
        /// exist. The second pass runs from the first type up and places columns for new sectors.
        /// Each type starts by re-sorting myListOfColumns.
        /// </summary>
        private void CheckSectorList(SectorList2 aSectorList, string aSectorListName, PropertyDescriptorCollection aListOfProps)
        {
            // Enum.GetValues returns the values ordered by their underlying value.
            eSectorTypes[] allSectorTypes = (eSectorTypes[])Enum.GetValues(typeof(eSectorTypes));

            //do this loop first to just decrement our list where required

            for (int sectorTypeIndex = allSectorTypes.Count() - 1; sectorTypeIndex >= 0; sectorTypeIndex--)
            {
                SortColumnInfoList();
                int numOfSectorsInColumnList = GetNumberOfSectorsInColumnList(myListOfColumns, aSectorListName, allSectorTypes[sectorTypeIndex]);
                int numOfSectorsInSectorList = GetNumberOfSectorsInSectorList(aSectorList, allSectorTypes[sectorTypeIndex]);

                // Equal counts need no work.
                if (numOfSectorsInSectorList <= numOfSectorsInColumnList)
                {
                    if (numOfSectorsInSectorList < numOfSectorsInColumnList)
                    {
                        //we need to remove some columns
                        int numOfExtra = numOfSectorsInSectorList - 1; //list element will shift down from zero instead of one

                        // Example: 3 sectors of a type in the list and 5 columns give numOfExtra
                        // 2, so the columns with SectorNumber 3 and 4 are deactivated and 0 to 2
                        // are kept.
                        foreach (ColumnInformation aColInfo in myListOfColumns)
                        {
                            if (aColInfo.IsListColumn && aColInfo.ListName == aSectorListName && aColInfo.SectorType == allSectorTypes[sectorTypeIndex] && aColInfo.SectorNumber > numOfExtra && GetListIndexFromColumnName(aColInfo.ColumnName) - 1 >= 0)
                            {
                                int adjustedIndex = GetListIndexFromColumnName(aColInfo.ColumnName) - 1;
                                // The name becomes "List[&&n&type]", which no longer parses as an
                                // index. The entry therefore drops out of counts and name shifts
                                // and gets no grid column, while its layout stays in the record.
                                aColInfo.ColumnName = DeactivateListElement(aColInfo.ColumnName, aColInfo.SectorNumber, allSectorTypes[sectorTypeIndex]);
                                aColInfo.ActualColumnDisplayIndex = int.MaxValue;
                                if (adjustedIndex >= 0)
                                {
                                    // Closes the name gap so the remaining active names stay
                                    // consecutive.
                                    CompressAllSectorListIndices(myListOfColumns, aSectorListName, adjustedIndex);
                                }
                            }
                        }
                    }
                }
            }

            //do a loop for the increasing sectors - note cannot do both at same time as when we are increasing we may decrease another list that comes earlier. So both loops need to do this separately
            for (int j = 0; j <= allSectorTypes.Count() - 1; j++)
            {
                SortColumnInfoList();
                int numOfSectorsInColumnList = GetNumberOfSectorsInColumnList(myListOfColumns, aSectorListName, allSectorTypes[j]);
                int numOfSectorsInSectorList = GetNumberOfSectorsInSectorList(aSectorList, allSectorTypes[j]);

                // More sectors than columns: increaseCounter entries are added after the highest
                // existing name index of this type, or of an earlier type when this type has none.
                if (numOfSectorsInSectorList > numOfSectorsInColumnList)
                {
                    int increaseCounter = numOfSectorsInSectorList - numOfSectorsInColumnList;
                    int addIndex = -1;

                    if (numOfSectorsInColumnList == 0)
                    {
                        // For the first type with no columns, addIndex stays -1 and the first new
                        // entry is named "List[0]".
                        if (j > 0)
                        {
                            addIndex = GetAddIndexForNewSectors(myListOfColumns, aSectorListName, allSectorTypes[j - 1]);
                        }
                    }
                    else
                    {
                        addIndex = GetAddIndexForNewSectors(myListOfColumns, aSectorListName, allSectorTypes[j]);
                    }

                    for (int i = 0; i <= increaseCounter - 1; i++)
                    {
                        addIndex++;
                        // Sector numbers continue from the count already present: with 2 columns
                        // and 4 sectors, the new ones are 2 and 3.
                        int sectorIndex = i + numOfSectorsInColumnList;

                        EstimatedInformationForColumn newEstInfo = GetNewListIndexForExpandedList(allSectorTypes[j], (sectorIndex), myListOfColumns, true);

                        if (newEstInfo != null)
                        {
                            ColumnInformation aColToModify = null;

                            // Reuses an entry with the same sector number and type, such as one
                            // deactivated earlier, matching on those two fields only. The first
                            // match is renamed to the new slot and takes the estimated positions
                            // and copied settings.
                            foreach (ColumnInformation aCol in myListOfColumns)
                            {
                                if (aCol.SectorNumber == (sectorIndex) && aCol.SectorType == allSectorTypes[j])
                                {
                                    aColToModify = aCol;
                                    aColToModify.ColumnName = aSectorListName + "[" + addIndex.ToString() + "]";
                                    // A placed estimate sets both positions; otherwise the entry
                                    // stays unplaced and keeps only a desired index.
                                    if (newEstInfo.Index != int.MaxValue)
                                    {
                                        aColToModify.ActualColumnDisplayIndex = newEstInfo.Index;
                                        aColToModify.DesiredColumnDisplayIndex = newEstInfo.Index;
                                    }
                                    else
                                    {
                                        aColToModify.ActualColumnDisplayIndex = int.MaxValue;
                                        aColToModify.DesiredColumnDisplayIndex = newEstInfo.DesiredIndex;
                                    }

                                    aColToModify.ColumnDisplayName = newEstInfo.ColumnName;
                                    aColToModify.DeltaMode = newEstInfo.DeltaMode;
                                    aColToModify.DeltaReference = newEstInfo.DeltaReference;
                                    aColToModify.IsColumnVisible = newEstInfo.IsVisible;

                                    break;
                                }
                            }

                            // No entry to reuse, so a new one with width 100 is created.
                            if (aColToModify == null)
                            {
                                if (newEstInfo.Index != int.MaxValue)
                                {
                                    aColToModify = new ColumnInformation(aSectorListName + "[" + addIndex.ToString() + "]", newEstInfo.ColumnName, newEstInfo.Index, newEstInfo.Index, newEstInfo.IsVisible, 100, true, aSectorListName, allSectorTypes[j], (sectorIndex), true, newEstInfo.DeltaMode, newEstInfo.DeltaReference);
                                }
                                else
                                {
                                    aColToModify = new ColumnInformation(aSectorListName + "[" + addIndex.ToString() + "]", newEstInfo.ColumnName, int.MaxValue, newEstInfo.DesiredIndex, newEstInfo.IsVisible, 100, true, aSectorListName, allSectorTypes[j], (sectorIndex), true, newEstInfo.DeltaMode, newEstInfo.DeltaReference);
                                }
                                
                            }

                            // Renames the list's other entries at or above addIndex one higher so
                            // the new name is unique. It then shifts positions if another column
                            // already holds the new entry's index.
                            IncrementListName(myListOfColumns, (aColToModify), aSectorListName, allSectorTypes[j], (addIndex));

                            ShiftAllSubsequentActualIndices(aColToModify);

                            // Reused entries are already in the record; only new ones are added.
                            if (!myListOfColumns.Contains(aColToModify))
                            {
                                myListOfColumns.Add(aColToModify);
                            }

                        }
                        else
                        {
                            //it's possible that there is a column already in the column list but not in the datagridview
                            //We check whether there is a column available of the right sector type, and add it because we know it will fit
                            ColumnInformation aColInfo = null;

                            foreach (ColumnInformation aCol in myListOfColumns)
                            {
                                if (aCol.SectorNumber == (sectorIndex) && aCol.SectorType == allSectorTypes[j])
                                {
                                    aColInfo = aCol;
                                    aColInfo.ColumnName = aSectorListName + "[" + addIndex.ToString() + "]";
                                    break;
                                }
                            }

                            // The found entry keeps its old positions and settings; only its name
                            // and the shifts change.
                            if (aColInfo != null)
                            {
                                IncrementListName(myListOfColumns, (aColInfo), aSectorListName, allSectorTypes[j], (addIndex));
                                ShiftAllSubsequentActualIndices(aColInfo);

                                if (!myListOfColumns.Contains(aColInfo))
                                {
                                    myListOfColumns.Add(aColInfo);
                                }
                            }
                            else
                            {
                                //At last resort, if there is no column for this list, we will just add a new one with the default column names
                                
                                //we'll stick it at the end of the visible columns so it is visible
                                int maxIndex = -1;
                                // The new entry goes one past the highest placed actual index (0
                                // if none), is visible, uses the default sector-list header and
                                // has no delta.
                                foreach (ColumnInformation col in myListOfColumns)
                                {
                                    if ((col.ActualColumnDisplayIndex != int.MaxValue) && (col.ActualColumnDisplayIndex > maxIndex))
                                    {
                                        maxIndex = col.ActualColumnDisplayIndex;
                                    }
                                }
                                maxIndex++;

                                {
                                    ColumnInformation newCol = new ColumnInformation(aSectorListName + "[" + addIndex.ToString() + "]", myDefaultNameForSectorListColumn, maxIndex, maxIndex, true, 100, true, aSectorListName, allSectorTypes[j], (sectorIndex), true, TimeDataType.eDeltaValueDisplayMode.None, "");

                                    IncrementListName(myListOfColumns, (newCol), aSectorListName, allSectorTypes[j], (addIndex));
                                    ShiftAllSubsequentActualIndices(newCol);

                                    if (!myListOfColumns.Contains(newCol))
                                    {
                                        myListOfColumns.Add(newCol);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs CheckSectorList for every SectorList2-backed list among the properties, each
        /// against the sample item's list.
        /// </summary>
        private void CheckAllSectorLists(PropertyDescriptorCollection aListOfProps)
        {
            foreach (var sectorList in GetAllSectorLists(aListOfProps))
            {
                CheckSectorList((SectorList2)GetListByListName(sectorList), sectorList, aListOfProps);
            }

            
        }

        /// <summary>
        /// Rebuild with the "other" update type, under which new non-list columns start hidden.
        /// </summary>
        private void AddColumnsAfterNewDataSource()
        {
            AddColumnsAfterNewDataSource(eUpdateType.other);
        }

        /// <summary>
        /// Returns the DisplayName attribute text of a property, or null when it has none.
        /// </summary>
        private string GetDisplayNameAttribute(PropertyDescriptor aProp)
        {
            if (aProp == null)
            {
                return null;
            }
            if (aProp.Attributes == null)
            {
                return null;
            }

            foreach (Attribute attr in aProp.Attributes)
            {
                if (attr is DisplayNameAttribute dna)
                {
                    return dna.DisplayName;
                }
            }

            return null;
        }

        /// <summary>
        /// Rebuilds every grid column from myListOfColumns and the list's item properties. Grid
        /// columns are removed and disposed, sector entries are reconciled and positions compacted.
        /// Columns are then added in three passes: entries in desired order, remaining entries that
        /// have a browsable property, and properties with no entry. The update type decides whether
        /// the last group starts hidden.
        /// </summary>
        private void AddColumnsAfterNewDataSource(eUpdateType anUpdateType)
        {
            // Adding and inserting columns changes display indices and widths; with these handlers
            // detached, those changes do not overwrite the stored layout. Both are reattached at
            // the end.
            this.ColumnDisplayIndexChanged -= HandleColumnDisplayIndexChanged;
            this.ColumnWidthChanged -= HandleColumnWidthChanged;


            // Clears the current cell so none refers to a column being removed.
            this.CurrentCell = null;
            // Removed from the end so the remaining indices stay valid during the loop.
            for (int i = this.Columns.Count - 1; i >= 0; i--)
            {
                var v = Columns[i];
                Columns.Remove(v);
                v.Dispose();
            }

            //add new columns based off the info in the info list
            SortColumnInfoList();

            // Property names are matched against ColumnName below, including the "List[i]" form.
            PropertyDescriptorCollection listOfProps = myList.GetItemProperties(null);
            // Tracks which properties already have a grid column, both by descriptor and by name.
            List<PropertyDescriptor> propListAdded = new List<PropertyDescriptor>();
            List<string> propListAdded_Strings = new List<string>();
            DataGridViewColumn dgvC = null;

            CheckAllSectorLists(listOfProps);

            SortColumnInfoList();

            CompressAllIndices(listOfProps);

            int j = 0; //j represents the actual and desired index

            // Entries are visited in sorted order; one is added only when its desired index equals
            // j, and j advances only then. Example: desired indices 0, 1 and 3 add the first two
            // and skip the third, which the next pass appends.
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                if (aColInfo.DesiredColumnDisplayIndex == j)
                {
                    foreach (PropertyDescriptor aProp in listOfProps)
                    {
                        if (aProp.Name == aColInfo.ColumnName)
                        {
                            // Sector elements and plain properties are built the same way; both
                            // take their cell type from ColumnTypeAttribute, defaulting to Label.
                            if (aColInfo.IsListColumn && aProp.PropertyType == typeof(SectorCorrelationItem))
                            {
                                aColInfo.ActualColumnDisplayIndex = j;
                                eColumnType t = eColumnType.Label;
                                foreach (Attribute attr in aProp.Attributes)
                                {
                                    if (attr is ColumnTypeAttribute cta)
                                    {
                                        t = cta.ColumnType;
                                    }
                                }

                                dgvC = CreateNewColumn(aProp.Name, aColInfo.IsColumnVisible, t);

                                dgvC.Width = aColInfo.ColumnWidth;
                                // Every column gets the same fill weight of 10.
                                dgvC.FillWeight = 10;

                                this.Columns.Add(dgvC);
                                string colHeaderText = aColInfo.ColumnDisplayName;

                                // The header is the entry's stored display name with escapes such
                                // as \s and \g expanded.
                                dgvC.HeaderText = GetColumnHeaderTextFromEscapedText(colHeaderText, aProp.Name);

                                // Re-applies a stored delta, recomputing every item's delta
                                // against the saved reference row.
                                if (aColInfo.DeltaMode > TimeDataType.eDeltaValueDisplayMode.None)
                                {
                                    SetColumnToDelta(aColInfo.ColumnName, aColInfo.DeltaReference, aColInfo.DeltaMode);
                                }

                                propListAdded.Add(aProp);
                                propListAdded_Strings.Add(aProp.Name);

                                j++;
                            }
                            else
                            {
                                aColInfo.ActualColumnDisplayIndex = j;
                                eColumnType t = eColumnType.Label;
                                foreach (Attribute attr in aProp.Attributes)
                                {
                                    if (attr is ColumnTypeAttribute cta)
                                    {
                                        t = cta.ColumnType;
                                    }
                                }
                                dgvC = CreateNewColumn(aProp.Name, aColInfo.IsColumnVisible, t);

                                dgvC.Width = aColInfo.ColumnWidth;
                                dgvC.FillWeight = 10;

                                this.Columns.Add(dgvC);
                                string colHeaderText = aColInfo.ColumnDisplayName;

                                dgvC.HeaderText = GetColumnHeaderTextFromEscapedText(colHeaderText, aProp.Name);

                                if (aColInfo.DeltaMode > TimeDataType.eDeltaValueDisplayMode.None)
                                {
                                    SetColumnToDelta(aColInfo.ColumnName, aColInfo.DeltaReference, aColInfo.DeltaMode);
                                }

                                propListAdded.Add(aProp);
                                propListAdded_Strings.Add(aProp.Name);

                                j++;
                            }

                        }
                    }
                }
            }

            // Re-applies the stored visibility to the first grid column, found by name.
            if (this.Columns.Count > 0)
            {
                foreach (ColumnInformation aColInfo in myListOfColumns)
                {
                    if (aColInfo.ColumnName == this.Columns[0].Name)
                    {
                        this.Columns[0].Visible = aColInfo.IsColumnVisible;
                    }
                }
            }

            //some properties might not be in the loop. These will just be adding with the auto indexing system
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                // Entries skipped by the ordered pass are appended at the end if a browsable
                // property still has their name; entries without a property, such as deactivated
                // sectors, get no column.
                if (!propListAdded_Strings.Contains(aColInfo.ColumnName))
                {
                    foreach (PropertyDescriptor aProp in listOfProps)
                    {
                        if (aProp.IsBrowsable && aProp.Name == aColInfo.ColumnName)
                        {
                            eColumnType t = eColumnType.Label;
                            foreach (Attribute attr in aProp.Attributes)
                            {
                                if (attr is ColumnTypeAttribute cta)
                                {
                                    t = cta.ColumnType;
                                }
                            }
                            dgvC = CreateNewColumn(aProp.Name, aColInfo.IsColumnVisible, t);

                            dgvC.Width = aColInfo.ColumnWidth;
                            dgvC.FillWeight = 10;

                            this.Columns.Add(dgvC);
                            string colHeaderText = aColInfo.ColumnDisplayName;

                            dgvC.HeaderText = GetColumnHeaderTextFromEscapedText(colHeaderText, aProp.Name);

                            if (aColInfo.DeltaMode > TimeDataType.eDeltaValueDisplayMode.None)
                            {
                                SetColumnToDelta(aColInfo.ColumnName, aColInfo.DeltaReference, aColInfo.DeltaMode);
                            }

                            propListAdded.Add(aProp);
                            propListAdded_Strings.Add(aProp.Name);
                        }
                    }
                }
            }

            // Last browsable property seen, so a new column is inserted directly after its
            // predecessor's grid column.
            PropertyDescriptor lastProp = null;

            //This adds columns that are not specified in the column information list.
            //This happens when we add categories on the fly during an event
            foreach (PropertyDescriptor aProp in listOfProps)
            {
                // Non-browsable properties never get a column.
                if (aProp.IsBrowsable)
                {
                    if (!propListAdded.Contains(aProp))
                    {
                        ColumnInformation infoOfColToAdd = null;

                        eColumnType t = eColumnType.Label;
                        foreach (Attribute attr in aProp.Attributes)
                        {
                            if (attr is ColumnTypeAttribute cta)
                            {
                                t = cta.ColumnType;
                            }
                        }

                        dgvC = CreateNewColumn(aProp.Name, t);

                        int insertIndex = 0;

                        if (lastProp == null)
                        {
                            insertIndex = 0;
                        }
                        else
                        {
                            // The predecessor already has a grid column at this point, from an
                            // earlier pass or an earlier iteration.
                            insertIndex = Columns[lastProp.Name].Index + 1;
                        }


                        // Header text comes from the DisplayName attribute first, then
                        // DefaultColumnNames.txt, then the property name.
                        string colName = GetDisplayNameAttribute(aProp);
                        if (string.IsNullOrEmpty(colName)) { colName = GetDefaultColumnName(aProp.Name); }
                        
                        if (IsListColumn(aProp.Name))
                        {
                            // Sector elements take their priority and sector number from the live
                            // item; if the element cannot be resolved, the entry becomes a list
                            // column without sector information.
                            SectorCorrelationItem aSecCorrItem = GetSectorCorrelationItemFromList(aProp.Name);

                            if (aSecCorrItem != null)
                            {
                                infoOfColToAdd = (new ColumnInformation(aProp.Name, colName, insertIndex, dgvC.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, false), true, GetListNameFromColumnName(aProp.Name), aSecCorrItem.SectorPriority, aSecCorrItem.SectorIndex, true, TimeDataType.eDeltaValueDisplayMode.None, ""));
                            } else
                            {
                                infoOfColToAdd = (new ColumnInformation(aProp.Name, colName, insertIndex, insertIndex, true, dgvC.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, false), true, GetListNameFromColumnName(aProp.Name), true, TimeDataType.eDeltaValueDisplayMode.None, ""));
                            }

                        }
                        else
                        {
                            bool isDeltaAble = false;
                            bool deltaIsCategorySpecific = false;
                            // Only TimeDataType properties can be delta-able; that flag and
                            // category specificity are read from the sample item (first row or
                            // template).
                            if (typeof(TimeDataType).IsAssignableFrom(aProp.PropertyType))
                            {
                                var aT = GetDataContainer();
                                if (aT != null)
                                {
                                    var aTimeDataType = GetTimeDataTypeVariable(aProp.Name, aT);
                                    isDeltaAble = aTimeDataType.IsDeltaAble;
                                    if (isDeltaAble)
                                    {
                                        deltaIsCategorySpecific = aTimeDataType.IsCategorySpecific;
                                    }
                                }
                            }

                            infoOfColToAdd = (new ColumnInformation(aProp.Name, colName, insertIndex, dgvC.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, false), isDeltaAble, TimeDataType.eDeltaValueDisplayMode.None, ""));
                            infoOfColToAdd.IsCategorySpecific = deltaIsCategorySpecific;
                        }

                        //force columns to begin with hidden in the regular loading situation
                        if (anUpdateType == eUpdateType.other && !infoOfColToAdd.IsListColumn)
                        {
                            // Under update type "other", new non-list columns start hidden;
                            // eventRaised and LoadFromXml leave them visible.
                            dgvC.Visible = false;
                            infoOfColToAdd.IsColumnVisible = false;
                        }

                        // Description is compared exactly with "hidden"; a property described that
                        // way always starts hidden.
                        if (aProp.Description.Equals("hidden"))
                        {
                            dgvC.Visible = false;
                            infoOfColToAdd.IsColumnVisible = false;
                        }

                        // Both branches insert at insertIndex.
                        if (lastProp == null)
                        {
                            this.Columns.Insert(insertIndex, dgvC);
                        }
                        else
                        {
                            this.Columns.Insert(insertIndex, dgvC);
                        }

                        dgvC.HeaderText = GetColumnHeaderTextFromEscapedText(colName, aProp.Name);
                        // Records the inserted column's width in the new entry.
                        infoOfColToAdd.ColumnWidth = dgvC.Width;
                        // The new entry takes insertIndex as its position, and existing entries at
                        // or after that position move up by one.
                        ShiftAllSubsequentActualIndices(infoOfColToAdd);
                        myListOfColumns.Add(infoOfColToAdd);
                    }

                    lastProp = aProp;
                }
            }

            // Sorted again so later steps see the record in order.
            SortColumnInfoList();

            this.ColumnDisplayIndexChanged += HandleColumnDisplayIndexChanged;
            this.ColumnWidthChanged += HandleColumnWidthChanged;
        }

        /// <summary>
        /// DataSourceChanged handler; rebuilds with the eventRaised update type.
        /// </summary>
        private void AddColumnsAfterNewDataSource(object sender, EventArgs e)
        {
            AddColumnsAfterNewDataSource(eUpdateType.eventRaised);
        }

        /// <summary>
        /// Stores a width change on every entry with that column name.
        /// </summary>
        private void HandleColumnWidthChanged(object sender, DataGridViewColumnEventArgs e)
        {
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                if (aColInfo.ColumnName == e.Column.Name)
                {
                    aColInfo.ColumnWidth = e.Column.Width;
                }
            }
        }

        /// <summary>
        /// Name lookup in a descriptor collection, used by CompressAllIndices.
        /// </summary>
        private bool PropertyDescriptionCollectionContainsByName(string aPropName, PropertyDescriptorCollection aPropDescriptorCollection)
        {
            foreach (var item in aPropDescriptorCollection)
            {
                if (((PropertyDescriptor)item).Name == aPropName)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Sample item for reflection: the first list item, or the list's template when the list is
        /// empty, so column types can be resolved before any data arrives.
        /// </summary>
        private T GetDataContainer()
        {
            T container = default(T);

            if (myList.Count > 0)
            { //we can get the data item itself to determine whether a property is a timedatatype or not
                container = myList[0];
            } else
            {
                container = myList.TemplateDataContainer;
            }

            return container;
        }

        /// <summary>
        /// Copies the current grid widths back into the record.
        /// </summary>
        public void UpdateColumnList()
        {
            foreach (DataGridViewColumn dgvCol in this.Columns)
            {
                foreach (ColumnInformation colInfo in myListOfColumns)
                {
                    if (colInfo.ColumnName == dgvCol.Name)
                    {
                        colInfo.ColumnWidth = dgvCol.Width;
                    }
                }
            }
        }

        /// <summary>
        /// Overload that creates the column visible.
        /// </summary>
        private DataGridViewColumn CreateNewColumn(string aName, eColumnType aColumnType)
        {
            return CreateNewColumn(aName, true, aColumnType);
        }

        /// <summary>
        /// The Textbox type gives an editable column; every other type gives a read-only label
        /// column. Both are NotSortable because CellClickHandler applies the sort to the list, and
        /// both use the custom cells and header cell defined below.
        /// </summary>
        private DataGridViewColumn CreateNewColumn(string aName, bool aIsVisible, eColumnType aColumnType)
        {
            if (aColumnType == eColumnType.Textbox)
            {
                HHTextboxColumn dgvC = new HHTextboxColumn();
                dgvC.ReadOnly = false;
                dgvC.DataPropertyName = aName;
                dgvC.Name = aName;
                dgvC.SortMode = DataGridViewColumnSortMode.NotSortable;
                dgvC.Visible = aIsVisible;

                dgvC.CellTemplate = new HHTextBoxCell();
                dgvC.HeaderCell = new HHHeaderCell();

                return dgvC;
            } else
            {
                HHLabelColumn dgvC = new HHLabelColumn();
                dgvC.ReadOnly = true;
                dgvC.DataPropertyName = aName;
                dgvC.Name = aName;
                dgvC.SortMode = DataGridViewColumnSortMode.NotSortable;
                dgvC.Visible = aIsVisible;

                dgvC.CellTemplate = new HHLabelCell();
                dgvC.HeaderCell = new HHHeaderCell();

                return dgvC;
            }        
        }

        /// <summary>
        /// Opens a slot for anInformation. If another active entry already holds its actual index,
        /// every placed, active entry at or above that index moves up by one; the desired index is
        /// handled the same way, independently. Example: a new entry at actual 3 with others at 3
        /// and 5 moves those to 4 and 6. Entries at int.MaxValue and deactivated ones never move.
        /// </summary>
        private void ShiftAllSubsequentActualIndices(ColumnInformation anInformation)
        {
            bool shiftRequired = false;
            if (anInformation.ActualColumnDisplayIndex != int.MaxValue)
            {
                foreach (ColumnInformation aColInfo in myListOfColumns)
                {
                    if (aColInfo.ActualColumnDisplayIndex == anInformation.ActualColumnDisplayIndex && aColInfo != anInformation && !aColInfo.ColumnName.Contains("[&&"))
                    {
                        shiftRequired = true;
                    }
                }
            }


            if (shiftRequired)
            {
                foreach (ColumnInformation aColInfo in myListOfColumns)
                {
                    if (aColInfo.ActualColumnDisplayIndex >= anInformation.ActualColumnDisplayIndex && aColInfo != anInformation && aColInfo.ActualColumnDisplayIndex != int.MaxValue && !aColInfo.ColumnName.Contains("[&&"))
                    {
                        aColInfo.ActualColumnDisplayIndex += 1;
                    }
                }
            }

            shiftRequired = false;
            if (anInformation.DesiredColumnDisplayIndex != int.MaxValue)
            {
                foreach (ColumnInformation aColInfo in myListOfColumns)
                {
                    if (aColInfo.DesiredColumnDisplayIndex == anInformation.DesiredColumnDisplayIndex && aColInfo != anInformation && !aColInfo.ColumnName.Contains("[&&"))
                    {
                        shiftRequired = true;
                    }
                }
            }


            if (shiftRequired)
            {
                foreach (ColumnInformation aColInfo in myListOfColumns)
                {
                    if (aColInfo.DesiredColumnDisplayIndex >= anInformation.DesiredColumnDisplayIndex && aColInfo != anInformation && aColInfo.DesiredColumnDisplayIndex != int.MaxValue && !aColInfo.ColumnName.Contains("[&&"))
                    {
                        aColInfo.DesiredColumnDisplayIndex += 1;
                    }
                }
            }
        }

        /// <summary>
        /// Closes gaps in actual indices from 0 upward. For each empty slot i, every placed, active
        /// entry at or above i that still has a property moves down by one in both actual and
        /// desired index. Example: actual 0, 2 and 3 become 0, 1 and 2. The loop returns early when
        /// no entry has an actual index above i; entries at int.MaxValue count as above.
        /// </summary>
        private void CompressAllIndices(PropertyDescriptorCollection aListOfProps)
        {
            for (int i = 0; i <= myListOfColumns.Count - 1; i++)
            {
                bool incrementRequired = false;

                //if there are any elements greater than the first, the pattern has not been broken before a greater index - so increment

                for (int j = 0; j <= myListOfColumns.Count - 1; j++)
                {
                    if (myListOfColumns[j].ActualColumnDisplayIndex > i)
                    {
                        incrementRequired = true;
                        break;
                    }
                }

                if (!incrementRequired)
                {
                    //if it's all less than, then we would have exited
                    return;
                }

                // Whether slot i is empty.
                bool itemNotFound = true;

                for (int j = 0; j <= myListOfColumns.Count - 1; j++)
                {
                    if (myListOfColumns[j].ActualColumnDisplayIndex == i)
                    {
                        itemNotFound = false;
                        break;
                    }
                }

                if (itemNotFound)
                {
                    for (int j = 0; j <= myListOfColumns.Count - 1; j++)
                    {
                        if (myListOfColumns[j].ActualColumnDisplayIndex >= i && myListOfColumns[j].ActualColumnDisplayIndex != int.MaxValue && PropertyDescriptionCollectionContainsByName(myListOfColumns[j].ColumnName, aListOfProps) && !myListOfColumns[j].ColumnName.Contains("[&&"))
                        {
                            myListOfColumns[j].ActualColumnDisplayIndex -= 1;
                            myListOfColumns[j].DesiredColumnDisplayIndex -= 1;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Re-expands the headers, for example after HandleOptionsUIMessage changes the escape
        /// values.
        /// </summary>
        public void RefreshColumnNames()
        {
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                foreach (DataGridViewColumn dgvC in this.Columns)
                {
                    if (aColInfo.ColumnName == dgvC.Name)
                    {
                        dgvC.HeaderText = GetColumnHeaderTextFromEscapedText(aColInfo.ColumnDisplayName, aColInfo.ColumnName);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Pushes each entry's header, width, display index and visibility onto its grid column,
        /// with the index and width handlers detached. Entries are applied in sorted order, and a
        /// display index outside 0 to ColumnCount - 1, such as int.MaxValue, is not applied.
        /// </summary>
        protected void ApplyColumnInformationToAllColumns()
        {
            this.ColumnDisplayIndexChanged -= HandleColumnDisplayIndexChanged;
            this.ColumnWidthChanged -= HandleColumnWidthChanged;

            SortColumnInfoList();

            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                foreach (DataGridViewColumn dgvC in this.Columns)
                {
                    if (aColInfo.ColumnName == dgvC.Name)
                    {
                        dgvC.HeaderText = GetColumnHeaderTextFromEscapedText(aColInfo.ColumnDisplayName, aColInfo.ColumnName);

                        dgvC.Width = aColInfo.ColumnWidth;

                        if (aColInfo.ActualColumnDisplayIndex >= 0 & aColInfo.ActualColumnDisplayIndex < this.ColumnCount)
                        {
                            dgvC.DisplayIndex = aColInfo.ActualColumnDisplayIndex;
                        }

                        dgvC.Visible = aColInfo.IsColumnVisible;

                        break;
                    }
                }
            }

            this.ColumnWidthChanged += HandleColumnWidthChanged;
            this.ColumnDisplayIndexChanged += HandleColumnDisplayIndexChanged;
        }

        /// <summary>
        /// Example: "Sectors[3]" gives "Sectors"; a name without '[' is returned unchanged.
        /// </summary>
        protected string GetListNameFromColumnName(string aColumnName)
        {
            if (!IsListColumn(aColumnName))
            {
                return aColumnName;
            }

            string listName = (aColumnName.Substring(0, aColumnName.LastIndexOf("[")));
            return listName;
        }

        /// <summary>
        /// Any '[' marks a list column, whether active like "List[2]" or deactivated like
        /// "List[&amp;&amp;...]".
        /// </summary>
        private bool IsListColumn(string aColumnName)
        {
            return aColumnName.Contains("[");          
        }

        /// <summary>
        /// Order is defined by ColumnInformationComparer; layout steps call this before walking the
        /// record in order.
        /// </summary>
        private void SortColumnInfoList()
        {
            myListOfColumns.Sort(new ColumnInformationComparer());
        }

        /// <summary>
        /// Loads "key,text" lines from Data\DefaultColumnNames.txt beside the executing assembly.
        /// Lines with fewer than two comma-separated parts are skipped, fields after the second are
        /// ignored, and the first line for a key wins. A missing or unreadable file is logged, and
        /// the dictionary keeps whatever was read before the error.
        /// </summary>
        private void ReadDefaultColumnNamesFile()
        {
            try
            {
                var assemblyPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                string filename = assemblyPath.Trim('\\') + "\\Data\\DefaultColumnNames.txt";
                using (var sr = new System.IO.StreamReader(filename))
                {
                    string[] vals = null;

                    while (!sr.EndOfStream)
                    {
                        vals = sr.ReadLine().Split(',');
                        if (vals.Count() >= 2 && !myColumnNamesFromFile.ContainsKey(vals[0]))
                        {
                            myColumnNamesFromFile.Add(vals[0], vals[1]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
				logger.Error(ex, "{4B4A4717-E735-43C4-9A73-428D572DC098}", "Error loading default column names.");
            }
        }

        /// <summary>
        /// Returns the index inside the last brackets plus one: "Sectors[0]" gives 1 and
        /// "Sectors[3]" gives 4, so callers subtract one for the zero-based index. Deactivated
        /// names, and names whose last ']' comes before the last '[', give -1.
        /// </summary>
        protected int GetListIndexFromColumnName(string aColName)
        {
            if (aColName.Contains("[") && aColName.Contains("]") && aColName.LastIndexOf("]") < aColName.LastIndexOf("["))
            {
                return -1;
            }

            string listIndexAsString = aColName.Substring(aColName.LastIndexOf("[") + 1, aColName.LastIndexOf("]") - aColName.LastIndexOf("[") - 1);
            int listIndexAsInt = 0;

            if (int.TryParse(listIndexAsString, out listIndexAsInt))
            {
                return listIndexAsInt + 1;
            }
            else
            {
                return -1; //eg If it's an "inactive" sector list 8[&&0&0] it won't convert
            }
        }

        /// <summary>
        /// Adds incrementAmount to the bracketed index, so ("Sectors[3]", -1) gives "Sectors[2]";
        /// names that do not parse are returned unchanged.
        /// </summary>
        protected string IncrementListIndexInName(string aColName, int incrementAmount)
        {
            if (aColName.Contains("[") && aColName.Contains("]") && aColName.LastIndexOf("]") < aColName.LastIndexOf("["))
            {
                return aColName;
            }

            string listIndexAsString = aColName.Substring(aColName.LastIndexOf("[") + 1, aColName.LastIndexOf("]") - aColName.LastIndexOf("[") - 1);
            int listIndexAsInt = 0;

            if (int.TryParse(listIndexAsString, out listIndexAsInt))
            {
                int newListIndex = listIndexAsInt + incrementAmount;

                string newName = GetListNameFromColumnName(aColName) + "[" + newListIndex.ToString() + "]";
                return newName;
            }
            else
            {
                return aColName;
            }
        }

        /// <summary>
        /// Replaces the index with a "[&amp;&amp;sector&amp;type]" marker: ("Sectors[4]", 5, a
        /// type) gives "Sectors[&amp;&amp;5&amp;" + the type's name + "]". Other methods detect the
        /// marker by "[&amp;&amp;" and skip such entries.
        /// </summary>
        protected string DeactivateListElement(string aColName, int aSectorIndex, eSectorTypes aPriority)
        {
            if (aColName.Contains("[") && aColName.Contains("]") && aColName.LastIndexOf("]") < aColName.LastIndexOf("["))
            {
                return aColName;
            }

            string newColName = GetListNameFromColumnName(aColName) + "[&&" + (aSectorIndex).ToString() + "&" + (aPriority).ToString() + "]";
            return newColName;
        }

        /// <summary>
        /// Reads, by reflection on the sample item, the list property named by the column's list
        /// part; returns null for non-list names or when there is no sample item.
        /// </summary>
        private ICollection GetListByColumnName(string aColumnName)
        {
            if (IsListColumn(aColumnName))
            {
                string listName = GetListNameFromColumnName(aColumnName);
                var dataItem = GetDataContainer();

                if (dataItem != null)
                {
                    return (ICollection)dataItem.GetType().GetProperty(listName).GetValue(dataItem);
                }
            }

            return null;

        }

        /// <summary>
        /// Same reflection lookup, by list name.
        /// </summary>
        private ICollection GetListByListName(string aListName)
        {
            var dataItem = GetDataContainer();

            if (dataItem != null)
            {
                return (ICollection)dataItem.GetType().GetProperty(aListName).GetValue(dataItem);
            }

            return null;
        }

        /// <summary>
        /// Returns the list only when it is a SectorList2.
        /// </summary>
        private SectorList2 GetSectorListByColumnName(string aColumnName)
        {
            ICollection aList = GetListByColumnName(aColumnName);

            if (aList != null && typeof(SectorList2).IsAssignableFrom(aList.GetType()))
            {
                return (SectorList2)aList;
            }

            return null;
        }

        /// <summary>
        /// Returns the element addressed by the column name's index, or null when the list is
        /// missing or the index is out of range.
        /// </summary>
        private SectorCorrelationItem GetSectorCorrelationItemFromList(string aColName)
        {
            int index = GetListIndexFromColumnName(aColName) - 1;
            SectorList2 aList = GetSectorListByColumnName(aColName);

            if (aList != null && index >= 0 && index < aList.Count)
            {
                return aList[index];
            }

            return null;
        }

        /// <summary>
        /// Expands header escapes in turn: \s becomes the one-based list index, \n a line break,
        /// and \g and \p the sector name and priority word. Those two come from the live item when
        /// the grid has the column and from the stored entry otherwise. \x, \%, \m and \w become
        /// the option counts. Example: "S\s" for "Sectors[1]" gives "S2".
        /// </summary>
        protected virtual string GetColumnHeaderTextFromEscapedText(string anEscapedColumnHeader, string aColName)
        {
            // "\\s" in a regular string literal is the two characters backslash and s, the same
            // text as @"\s".
            if (anEscapedColumnHeader.Contains("\\s"))
            {
                int idx = GetListIndexFromColumnName(aColName);



                // Deactivated names give -1, so their \s stays as written.
                if (idx >= 0)
                {
                    anEscapedColumnHeader = anEscapedColumnHeader.Replace("\\s", idx.ToString());
                }
            }

            if (anEscapedColumnHeader.Contains(@"\n"))
            {
                // Becomes a newline followed by a carriage return; column headers wrap
                // (SetDGV_Style sets WrapMode to True).
                anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\n", "\n\r");
            }

            if (anEscapedColumnHeader.Contains(@"\g") | anEscapedColumnHeader.Contains(@"\p"))
            {
                if (Columns.Contains(aColName))
                {
                    SectorCorrelationItem aSecCorrItem = GetSectorCorrelationItemFromList(aColName);

                    if (aSecCorrItem != null)
                    {
                        anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\g", aSecCorrItem.SectorName);
                        anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\p", SectorList2.GetPWord(aSecCorrItem.SectorPriority));
                    }
                }
                else
                {
                    // The grid has no such column, for instance a deactivated sector, so the label
                    // is built from the type's sector prefix and the stored sector number.
                    foreach (ColumnInformation aColInfo in myListOfColumns)
                    {
                        if (aColInfo.ColumnName == aColName)
                        {
                            anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\g", SectorList2.GetSPreffix(aColInfo.SectorType) + aColInfo.SectorNumber.ToString());
                            anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\p", SectorList2.GetPWord(aColInfo.SectorType));
                        }
                    }
                }
            }

            if (anEscapedColumnHeader.Contains(@"\x"))
            {
                anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\x", myBestXAvgLapsCount.ToString());
            }

            if (anEscapedColumnHeader.Contains(@"\%"))
            {
                anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\%", myBestXPercentAvgLapsCount.ToString() + "%");
            }

            if (anEscapedColumnHeader.Contains(@"\m"))
            {
                anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\m", myBestXInMovingCount.ToString());
            }

            if (anEscapedColumnHeader.Contains(@"\w"))
            {
                anEscapedColumnHeader = anEscapedColumnHeader.Replace(@"\w", myMovingWindowSize.ToString());
            }

            return anEscapedColumnHeader;
        }

        /// <summary>
        /// For "Sectors[2]" the lookup key is "Sectors"; with no entry, the full original name,
        /// brackets included, is returned.
        /// </summary>
        protected virtual string GetDefaultColumnName(string aName)
        {
            string aResult = "";

            if (aName.Contains("["))
            {
                string newName = (aName.Substring(0, aName.LastIndexOf("[")));

                if (myColumnNamesFromFile.TryGetValue(newName, out aResult))
                {
                    return aResult;
                }
                else
                {
                    return aName;
                }

            } else
            {
                if (myColumnNamesFromFile.TryGetValue(aName, out aResult))
                {
                    return aResult;
                }
                else
                {
                    return aName;
                }
            }
        }

        private void SetDGV_Style()
        {
            this.Dock = DockStyle.Fill;
            this.EditMode = DataGridViewEditMode.EditProgrammatically;

            this.AllowUserToResizeColumns = true;
            this.AllowUserToAddRows = false;
            this.AllowUserToDeleteRows = false;
            this.RowHeadersVisible = myShowRowNumbers;
            this.AllowUserToOrderColumns = true;
            // Columns come only from AddColumnsAfterNewDataSource.
            this.AutoGenerateColumns = false;
            this.AllowUserToResizeRows = false;
            this.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.BackgroundColor = (BlackBackground ? Color.Black : Color.White) ;

            this.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal;


            this.DefaultCellStyle.Font = new Font("Microsoft Sans Serif", 9.75F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True;
            this.ColumnHeadersDefaultCellStyle.Font = new Font("Microsoft Sans Serif", 9.75F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Orange;

            this.RowHeadersDefaultCellStyle.Font = new Font("Microsoft Sans Serif", 9.75F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.RowHeadersWidth = 60;
        }

        /// <summary>
        /// Fits row heights to new content unless a bulk import is running.
        /// </summary>
        protected virtual void HandleRowsAdded(object sender, DataGridViewRowsAddedEventArgs e)
        {
            if (!MyIsBulkImport)
            {
                this.AutoResizeRows();
            }
        }

        /// <summary>
        /// Stores the new height for rows whose ItemID is already in myListOfRows; other IDs are
        /// ignored.
        /// </summary>
        private void HandleRowHeightChanged(object sender, DataGridViewRowEventArgs e)
        {
            T anItem = (T)e.Row.DataBoundItem;

            if (myListOfRows.ContainsKey(anItem.ItemID))
            {
                myListOfRows[anItem.ItemID].RowHeight = e.Row.Height;
            }
        }

        /// <summary>
        /// Maps the list's sort direction onto the grid's sort glyph state.
        /// </summary>
        private void UpdateDGVSortDirection()
        {
            switch (myList.SortDirection)
            {
                case System.ComponentModel.ListSortDirection.Ascending:
                    DGVSortDirection = SortOrder.Ascending;
                    break;
                case System.ComponentModel.ListSortDirection.Descending:
                    DGVSortDirection = SortOrder.Descending;
                    break;
            }
        }

        /// <summary>
        /// Handles three gestures. A single left click on a header sorts the list by that column, a
        /// left double click on a row toggles its highlight, and a right click on a TimeDataType
        /// cell manages deltas. Clicks in the row header (column -1) are ignored, and each branch
        /// logs its own exceptions.
        /// </summary>
        protected virtual void CellClickHandler(object sender, DataGridViewCellMouseEventArgs e)
        {
            DataGridView senderGrid = null;
            senderGrid = sender as DataGridView;
            if ((senderGrid == null)) { return; }

            if (e.ColumnIndex == -1)
            {
                return;
            }

            if (e.RowIndex == -1 && e.Button == MouseButtons.Left & e.Clicks == 1)
            {
                //code for sorting

                try
                {
                    // Clicking the current sort column again toggles the direction; any other
                    // column sorts ascending.
                    if (!_isCustomSort && myList.SortString == senderGrid.Columns[e.ColumnIndex].Name)
                    {
                        SortColumnIndex = e.ColumnIndex;
                        // Ascending is 0 and Descending 1 in ListSortDirection, so (value + 1) % 2
                        // flips between them.
                        myList.SortDirection = (System.ComponentModel.ListSortDirection)((int)(myList.SortDirection + 1) % 2);
                        UpdateDGVSortDirection();

                    }
                    else
                    {
                        SortColumnIndex = e.ColumnIndex;
                        myList.SortDirection = System.ComponentModel.ListSortDirection.Ascending;
                        UpdateDGVSortDirection();
                    }

                    // HHHeaderCell adds 16 pixels to the sort column's width, so both the previous
                    // and the new sort column are resized.
                    if (DrawSortGlyph)
                    {
                        senderGrid.AutoResizeColumn(_previousSortColumnIndex);
                        senderGrid.AutoResizeColumn(e.ColumnIndex);
                    }
                    
                    _isCustomSort = false;
                    // The bound list does the sorting, using the column name as the property name.
                    myList.ApplySort(senderGrid.Columns[e.ColumnIndex].Name);
					Invalidate();
					_previousSortColumnIndex = e.ColumnIndex;

				}
				catch (Exception ex)
				{
					logger.Error(ex, "{D26AA395-17E2-47C3-8334-5D43D8BA9BC9}", "Error in CellClickHandler first case");
				}

			}
			else if (e.Clicks == 2 && e.Button == MouseButtons.Left && e.RowIndex >= 0)
            {
                //code for row highlighting
                try
                {
                    // Only items implementing IHighlightRow can be highlighted; the row index is
                    // used directly as the list index.
                    if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
                    {
                        var anIHighlightRow = (IHighlightRow)myList[e.RowIndex];
                        anIHighlightRow.IsRowHightLighted = !anIHighlightRow.IsRowHightLighted;

                        // Keeps the stored row state in step, so the highlight is restored on
                        // rebinds and saved to XML.
                        if (myListOfRows.ContainsKey(((IIdentifiableDataContainer)anIHighlightRow).ItemID))
                        {
                            myListOfRows[((IIdentifiableDataContainer)anIHighlightRow).ItemID].IsRowHighlighted = anIHighlightRow.IsRowHightLighted;
                        }

                        if (!anIHighlightRow.IsRowHightLighted)
                        {
                            AreAllRowsHighlighted = false;
                        }

                        if (this.RowHighlightChanged != null)
                        {
                            RowHighlightChanged(((IIdentifiableDataContainer)anIHighlightRow).ItemID, anIHighlightRow.IsRowHightLighted);
                        }

                        InvalidateRow(e.RowIndex);

                    }


                }
                catch (Exception ex)
                {
                    logger.Error(ex, "{A383BB3E-B2F9-497F-AD63-96DD9944E033}", "Error in CellClickHandler second case");
                }
            }
            else if (e.Button == MouseButtons.Right && e.RowIndex >= 0 && e.ColumnIndex >= 0)
            {
                try
                {
                    //Only if the item is a time data type, then we can calculate the deltas from them

                    Type t = this.Columns[e.ColumnIndex].ValueType;

                    // Delta gestures need a TimeDataType column; the clicked row becomes the
                    // reference.
                    if (typeof(TimeDataType).IsAssignableFrom(t))
                    {
                        T aRow = (T)this.Rows[e.RowIndex].DataBoundItem;
                        string aPropName = this.Columns[e.ColumnIndex].DataPropertyName;
                        TimeDataType aTdt = GetTimeDataTypeVariable(aPropName, aRow);

                        if (aTdt.IsDeltaAble)
                        {
                            // Right double click: when the cell shows no delta, every column's
                            // delta is cleared; otherwise every TimeDataType column is set to
                            // delta against this row in the cell's mode. Subscribers receive the
                            // row ID and the resulting mode.
                            if (e.Clicks == 2)
                            {
                                var aDeltaMode = aTdt.DeltaValueDisplayMode;

                                if (aDeltaMode == TimeDataType.eDeltaValueDisplayMode.None)
                                {
                                    //remove delta
                                    ClearAllColumnsDelta();
                                    myFullRefreshRequired = true;

                                    if (this.DeltaModeChanged != null)
                                    {
                                        DeltaModeChanged(((IIdentifiableDataContainer)aRow).ItemID, TimeDataType.eDeltaValueDisplayMode.None);
                                    }
                                }
                                else
                                {
                                    //force columns to delta

                                    SetAllColumnsToDelta(aRow, aDeltaMode);
                                    myFullRefreshRequired = true;

                                    if (this.DeltaModeChanged != null)
                                    {
                                        DeltaModeChanged(((IIdentifiableDataContainer)aRow).ItemID, aDeltaMode);
                                    } 
                                }
                            }
                            else
                            if (e.Clicks == 1)
                            {
                                // A right single click on the reference cell of a delta column
                                // cycles its mode to the next numeric value modulo 3; when that
                                // value is None, the column's delta is cleared.
                                if (aTdt.DeltaValueDisplayMode > TimeDataType.eDeltaValueDisplayMode.None && aTdt.IsReference)
                                {
                                    TimeDataType.eDeltaValueDisplayMode aDeltaMode = (TimeDataType.eDeltaValueDisplayMode)(((int)aTdt.DeltaValueDisplayMode + 1) % 3);

                                    if (aDeltaMode == TimeDataType.eDeltaValueDisplayMode.None)
                                    {
                                        ClearDeltaFromColumn(aPropName);
                                        NotifyColumnChanged(aPropName);
                                    }
                                    else
                                    {
                                        SetColumnToDelta(aPropName, aRow, aDeltaMode);
                                        NotifyColumnChanged(aPropName);
                                    }
                                }
                                else if (aTdt.DeltaValueDisplayMode > TimeDataType.eDeltaValueDisplayMode.None)
                                {
                                    // On a non-reference cell of a delta column, this row becomes
                                    // the reference and the mode is kept.
                                    SetColumnToDelta(aPropName, aRow, aTdt.DeltaValueDisplayMode);
                                    NotifyColumnChanged(aPropName);
                                }
                                else
                                {
                                    // A column without a delta starts in absolute mode, referenced
                                    // on this row.
                                    SetColumnToDelta(aPropName, aRow, TimeDataType.eDeltaValueDisplayMode.Absolute);
                                    NotifyColumnChanged(aPropName);
                                }
                            }

                        }

                    }
                }
                catch (Exception ex)
                {
                    logger.Error(ex, "{8B5FB0D0-8DB4-4E99-970F-B26BDA9685A9}", "Error in CellClickHandler third case");
                }

            }
        }

        /// <summary>
        /// Searches myList.OriginalList by ID and sets the highlight flag and the stored row state
        /// of the first match. It clears AreAllRowsHighlighted when turning a row off and
        /// invalidates the grid row bound to that ID, if there is one. Does nothing when the item
        /// type lacks IHighlightRow.
        /// </summary>
        public void SetRowHighlighted(string anID, bool anIsHighlighted)
        {
            if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
            {
                foreach (T aContainer in myList.OriginalList)
                {
                    IIdentifiableDataContainer anIContainer = (IIdentifiableDataContainer)aContainer;

                    if (anIContainer.ItemID == anID)
                    {
                        ((IHighlightRow)anIContainer).IsRowHightLighted = anIsHighlighted;

                        if (myListOfRows.ContainsKey(anIContainer.ItemID))
                        {
                            myListOfRows[anIContainer.ItemID].IsRowHighlighted = anIsHighlighted;
                        }

                        if (!((IHighlightRow)anIContainer).IsRowHightLighted)
                        {
                            AreAllRowsHighlighted = false;
                        }

                        foreach (DataGridViewRow aRow in this.Rows)
                        {
                            if (((IIdentifiableDataContainer)aRow.DataBoundItem).ItemID == anIContainer.ItemID)
                            {
                                InvalidateRow(aRow.Index);
                                return;
                            }
                        }

                        return;
                    }
                }
            }
        }

        /// <summary>
        /// CellFormatting handler; colours are applied only when the result has exactly two
        /// entries, so a null result leaves the default style.
        /// </summary>
        private void CellFormatHandler(object sender, DataGridViewCellFormattingEventArgs e)
		{
			try
			{
				Color[] backgroundAndForegroundColors = GetCellFormatColours(sender, e);

				if (backgroundAndForegroundColors != null && backgroundAndForegroundColors.Count() == 2)
				{
					e.CellStyle.BackColor = backgroundAndForegroundColors[0];
					e.CellStyle.ForeColor = backgroundAndForegroundColors[1];
				}
			}
			catch (Exception ex)
			{
				logger.Error(ex, "{1B8480E4-A8B5-4434-8F97-93A085052803}", "Error in Cell Format Handler");
			}
		}

        /// <summary>
        /// Best-type colours for the cell's TimeDataType, or null when the cell holds none.
        /// </summary>
        protected Color[] PaintBestableTimeDataType(DataGridViewCellFormattingEventArgs e)
        {
            var aTimeDataTypeObject = GetTimeDataTypeCellObjectFromIndices(e.RowIndex, e.ColumnIndex);

            if (aTimeDataTypeObject != null)
            {
                return PaintBestableTimeDataType(e, aTimeDataTypeObject);
            }

            return null;
        }

        /// <summary>
        /// A null object counts as eBestType.None, which gives the base row colours.
        /// </summary>
        protected Color[] PaintBestableTimeDataType(DataGridViewCellFormattingEventArgs e, TimeDataType aTimeDataTypeObject)
        {
            eBestType aBestType = eBestType.None;

            if (aTimeDataTypeObject != null)
            {
                aBestType = aTimeDataTypeObject.InstanceBestType;
            }

            return GetColourArrayForBestType(aBestType, e);
        }

        /// <summary>
        /// Takes the user option colour for the best type and pairs it with the text colour
        /// ColorFunctionsWinForms.GetTextColor gives for it. An option that is Empty or
        /// Transparent, or any other best type, falls back to the base row colours.
        /// </summary>
        protected Color[] GetColourArrayForBestType(eBestType aBestType, DataGridViewCellFormattingEventArgs e)
        {
            switch (aBestType)
            {
                case eBestType.Overall:
                    {
                        Color returnColour1 = WinFormsControlsUserOptions.BestTimeOverallColour;
                        if (returnColour1 == System.Drawing.Color.Empty || returnColour1 == System.Drawing.Color.Transparent)
                        {
                            return BasePaintCell(e);
                        }
                        else
                        {
                            Color returnColor2 = ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.BestTimeOverallColour);
                            return new Color[] { returnColour1, returnColor2 };
                        }
                    }

                case eBestType.bestInClass:
                    {
                        Color returnColour1 = WinFormsControlsUserOptions.BestTimeInClassColour;
                        if (returnColour1 == System.Drawing.Color.Empty || returnColour1 == System.Drawing.Color.Transparent)
                        {
                            return BasePaintCell(e);
                        }
                        else
                        {
                            Color returnColor2 = ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.BestTimeInClassColour);
                            return new Color[] { returnColour1, returnColor2 };
                        }
                    }

                case eBestType.bestCar:
                    {
                        Color returnColour1 = WinFormsControlsUserOptions.BestTimeForCarColour;
                        if (returnColour1 == System.Drawing.Color.Empty || returnColour1 == System.Drawing.Color.Transparent)
                        {
                            return BasePaintCell(e);
                        }
                        else
                        {
                            Color returnColor2 = ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.BestTimeForCarColour);
                            return new Color[] { returnColour1, returnColor2 };
                        }
                    }

                case eBestType.Driver:
                    {
                        Color returnColour1 = WinFormsControlsUserOptions.BestTimeForDriverColour;
                        if (returnColour1 == System.Drawing.Color.Empty || returnColour1 == System.Drawing.Color.Transparent)
                        {
                            return BasePaintCell(e);
                        }
                        else
                        {
                            Color returnColor2 = ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.BestTimeForDriverColour);
                            return new Color[] { returnColour1, returnColor2 };
                        }
                    }

                case eBestType.Stint:
                    {
                        Color returnColour1 = WinFormsControlsUserOptions.BestTimeForStintColour;
                        if (returnColour1 == System.Drawing.Color.Empty || returnColour1 == System.Drawing.Color.Transparent)
                        {
                            return BasePaintCell(e);
                        }
                        else
                        {
                            Color returnColor2 = ColorFunctionsWinForms.GetTextColor(WinFormsControlsUserOptions.BestTimeForStintColour);
                            return new Color[] { returnColour1, returnColor2 };
                        }
                    }

                default:
                    return BasePaintCell(e);

            }
        }

        /// <summary>
        /// Decides a cell's colours. The "Category" column uses the category colour from the
        /// function or, without one, from the car manager, when the items implement
        /// IFilterableItem. A TimeDataType cell is coloured, in this order, by its best type, a
        /// custom background, or its delta colour when it is not the reference. Everything else
        /// gets the base row colours; subclasses may override.
        /// </summary>
        protected virtual Color[] GetCellFormatColours(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (Columns[e.ColumnIndex].Name.Equals("Category"))
            {
                if (myUICarManager != null || _getCategoryColourFunc != null)
                {
                    if (typeof(IFilterableItem).IsAssignableFrom(GetItemType()))
                    {
                        var anIntegratableScoreboardItem = (IFilterableItem)myList[e.RowIndex];

                        Color aCatColour;
                        if (_getCategoryColourFunc != null)
                        {
                            aCatColour = _getCategoryColourFunc(anIntegratableScoreboardItem.CategoryID);
                        }
                        else
                        {
                            aCatColour = myUICarManager.GetCategoryColour(anIntegratableScoreboardItem.CategoryID);
                        }
                        // A category without a colour uses the base row colours.
                        if (aCatColour == Color.Empty)
                        {
                            return BasePaintCell(e);
                        }
                        else
                        {
                            Color txtColor = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(aCatColour);
                            return new Color[] { aCatColour, txtColor };
                        }
                    }
                }
            }

            // Category cells that could not be coloured fall through to the same rules as other
            // cells.
            TimeDataType aTimeDataType = GetTimeDataTypeCellObjectFromIndices(e.RowIndex, e.ColumnIndex);

            if (aTimeDataType != null)
            {
                if (aTimeDataType.IsBestable && aTimeDataType.InstanceBestType > eBestType.None)
                {
                    eBestType aBestType = eBestType.None;
                    aBestType = aTimeDataType.InstanceBestType;
                    return GetColourArrayForBestType(aBestType, e);
                }
                else if (aTimeDataType.IsCustomBackgroundColour && aTimeDataType.CustomBackgroundColour != Color.Empty)
                {
                    return new Color[] { aTimeDataType.CustomBackgroundColour, ColorFunctionsWinForms.GetTextColor(aTimeDataType.CustomBackgroundColour) };
                }
                else if (aTimeDataType.DeltaValueDisplayMode > TimeDataType.eDeltaValueDisplayMode.None && aTimeDataType.IsReference == false)
                {
                    // The reference cell keeps the row colour; other cells take the colour
                    // TimeDataType computes for their delta.
                    Color aColor = aTimeDataType.GetColourForDelta();

                    if (aColor != System.Drawing.Color.Empty)
                    {
                        return new Color[] { aColor, ColorFunctionsWinForms.GetTextColor(aColor) };
                    }
                    else
                    {
                        return BasePaintCell(e);
                    }
                }
                else
                {
                    return BasePaintCell(e);
                }
            }
            else
            {
                return BasePaintCell(e);
            }
        }

        /// <summary>
        /// Alternative formatting that only uses the row colours.
        /// </summary>
        protected Color[] CellFormatHandler_Simple(object sender, DataGridViewCellFormattingEventArgs e)
        {
            return BasePaintCell(e);
        }

        /// <summary>
        /// Returns the row highlight colour when the item is highlighted, otherwise the alternating
        /// blank colour, each with its text colour. Returns null for the header row (-1), leaving
        /// the style unchanged.
        /// </summary>
        private Color[] BasePaintCell(DataGridViewCellFormattingEventArgs e)
        {
            var index = e.RowIndex;

            if (e.RowIndex >= 0)
            {
                if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
                {
                    if (((IHighlightRow)myList[index]).IsRowHightLighted)
                    {
                        return new Color[] { ((IHighlightRow)myList[index]).RowColour, ColorFunctionsWinForms.GetTextColor(((IHighlightRow)myList[index]).RowColour) };
                    }
                    else
                    {
                        return new Color[] { GetRowBlankColor(index), ColorFunctionsWinForms.GetTextColor(GetRowBlankColor(index)) };
                    }
                }
                else
                {
                    return new Color[] { GetRowBlankColor(index), ColorFunctionsWinForms.GetTextColor(GetRowBlankColor(index)) };
                }
            }

            return null;
        }

        /// <summary>
        /// Like GetCellFormatColours, but without category or row-highlight handling. A
        /// non-reference delta cell whose delta colour is Empty returns null, keeping the existing
        /// style, and non-time cells get the blank row colours.
        /// </summary>
        protected Color[] CellFormatHandler_NonOverwrite(object sender, DataGridViewCellFormattingEventArgs e)
        {
            TimeDataType aTimeDataType = GetTimeDataTypeCellObjectFromIndices(e.RowIndex, e.ColumnIndex);

            if (aTimeDataType != null)
            {
                if (aTimeDataType.IsBestable && aTimeDataType.InstanceBestType > eBestType.None)
                {
                    eBestType aBestType = eBestType.None;
                    aBestType = aTimeDataType.InstanceBestType;
                    return GetColourArrayForBestType(aBestType, e);
                }
                else if (aTimeDataType.IsCustomBackgroundColour && aTimeDataType.CustomBackgroundColour != Color.Empty)
                {
                    return new Color[] { aTimeDataType.CustomBackgroundColour, ColorFunctionsWinForms.GetTextColor(aTimeDataType.CustomBackgroundColour) };
                }
                else if (aTimeDataType.DeltaValueDisplayMode > TimeDataType.eDeltaValueDisplayMode.None && aTimeDataType.IsReference == false)
                {
                    Color aColor = aTimeDataType.GetColourForDelta();

                    if (aColor != System.Drawing.Color.Empty)
                    {
                        return new Color[] { aColor, ColorFunctionsWinForms.GetTextColor(aColor) };
                    }
                }
                else
                {
                    int index = e.RowIndex;
                    return new Color[] { GetRowBlankColor(index), ColorFunctionsWinForms.GetTextColor(GetRowBlankColor(index)) };
                }
            }
            else
            {
                int index = e.RowIndex;
                return new Color[] { GetRowBlankColor(index), ColorFunctionsWinForms.GetTextColor(GetRowBlankColor(index)) };
            }

            return null;
        }

        /// <summary>
        /// Even rows are black or white, odd rows dark grey (RGB 70, 70, 70) or light grey,
        /// depending on the background. Example: row 3 on a white background gives LightGray.
        /// </summary>
        public static Color GetRowBlankColor(int index, bool blackBackground)
        {
            if (index % 2 == 1)
            {
                if (blackBackground)
                {
                    return Color.FromArgb(255, 70, 70, 70);
                }
                else
                {
                    return Color.LightGray;
                }

            }
            else
            {
                if (blackBackground)
                {
                    return Color.Black;
                }
                else
                {
                    return Color.White;
                }
            }
        }

        /// <summary>
        /// Uses this grid's BlackBackground setting.
        /// </summary>
        public Color GetRowBlankColor(int index)
        {
            return ScoreboardDGV<T>.GetRowBlankColor(index, BlackBackground);
        }

        /// <summary>
        /// Loads a layout file written by SaveColumnConfig; its root is ScoreboardDGV, and
        /// LoadFromXML looks for a second ScoreboardDGV element inside it.
        /// </summary>
        private void LoadColumns(string fileName)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(fileName);
                
            LoadFromXML((XmlElement)doc.SelectSingleNode("ScoreboardDGV"));
        }

        /// <summary>
        /// Writes the layout to a file with an indented ScoreboardDGV root, under which SaveToXML
        /// adds its own ScoreboardDGV element.
        /// </summary>
        private void SaveColumnConfig(string fileName)
        {
            XmlWriterSettings xws = new XmlWriterSettings();
            xws.Indent = true;
            xws.CloseOutput = true;

            using (XmlWriter xw = XmlWriter.Create(fileName, xws))
            {
                XmlDocument doc = new XmlDocument();
                XmlElement dgvElem = doc.CreateElement("ScoreboardDGV");
                doc.AppendChild(dgvElem);
                SaveToXML(dgvElem);
                doc.WriteTo(xw);
            }
        }

        /// <summary>
        /// Appends a ScoreboardDGV element that holds the column list, the row entries, the header
        /// height, the all-highlighted flag, the bound list's own state and any subclass data.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            XmlDocument doc = parentXMLElement.OwnerDocument;
            XmlElement XMLHelperElement = null;
            XmlElement XMLHelper2Element = null;

            XMLHelperElement = doc.CreateElement("ScoreboardDGV");
            XMLHelper2Element = doc.CreateElement("ColumnList");
            foreach (ColumnInformation aColInfo in myListOfColumns)
            {
                aColInfo.SaveToXML(XMLHelper2Element);
            }
            XMLHelperElement.AppendChild(XMLHelper2Element);

                
            // Row entries are written directly under the ScoreboardDGV element, and LoadFromXML
            // reads them from there; the RowList element is appended empty.
            XMLHelper2Element = doc.CreateElement("RowList");
            foreach (RowInformation aRowInfo in myListOfRows.Values)
            {
                aRowInfo.SaveToXML(XMLHelperElement);
            }
            XMLHelperElement.AppendChild(XMLHelper2Element);

            XMLHelperFunctions.WriteToXML(doc, "ColumnHeaderHeight", this.ColumnHeadersHeight.ToString(), XMLHelperElement);
            XMLHelperFunctions.WriteToXML(doc, "AreAllRowsHighlighted", this.AreAllRowsHighlighted.ToString(), XMLHelperElement);

            myList.SaveToXML(XMLHelperElement);
            this.SaveAdditionalInfoToXML(XMLHelperElement);
            parentXMLElement.AppendChild(XMLHelperElement);
        }

        /// <summary>
        /// Hook for subclasses to add their own elements; the base writes nothing.
        /// </summary>
        public virtual void SaveAdditionalInfoToXML(XmlElement parentXMLElement)
		{
        }

        /// <summary>
        /// Hook for subclasses to read what SaveAdditionalInfoToXML wrote; the base reads nothing.
        /// </summary>
        public virtual void LoadAdditionalInfoFromXML(XmlElement parentXMLElement)
        {
        }

        /// <summary>
        /// Clears the stored layout and row state, then reads them from a ScoreboardDGV child of
        /// parentXMLElement and lets the list and subclasses load their parts. It then rebuilds the
        /// grid columns and restores the sort column index.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            myListOfColumns.Clear();
            myListOfRows.Clear();

            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                if (parentXMLElement.ChildNodes[i].Name == "ScoreboardDGV")
                {
                    XmlNode scoreboardDGVNode = parentXMLElement.ChildNodes[i];
                    for (int j = 0; j <= scoreboardDGVNode.ChildNodes.Count - 1; j++)
                    {
                        if (scoreboardDGVNode.ChildNodes[j].Name == "ColumnList")
                        {
                            List<ColumnInformation> safeList = new List<ColumnInformation>();

                            for (int k = 0; k <= scoreboardDGVNode.ChildNodes[j].ChildNodes.Count - 1; k++)
                            {
                                if (scoreboardDGVNode.ChildNodes[j].ChildNodes[k].Name == "ColumnInformation")
                                {
                                    ColumnInformation aColInfo = new ColumnInformation();
                                    aColInfo.LoadFromXML((System.Xml.XmlElement)scoreboardDGVNode.ChildNodes[j].ChildNodes[k]);
                                    safeList.Add(aColInfo);
                                }
                            }

                            // Entries with a negative desired position are placed after the
                            // highest ordered one: desired 0, 1 and 4 plus two entries at -1 give
                            // those two 5 and 6, as both actual and desired index.
                            var colsInOrder = safeList.Where(x => x.DesiredColumnDisplayIndex >= 0).OrderBy(y => y.DesiredColumnDisplayIndex);
                            var colsNotInOrder = safeList.Where(x => x.DesiredColumnDisplayIndex < 0);

                            int currentIndex = 0;
                            if (colsInOrder.Any())
                            {
                                currentIndex = colsInOrder.Last().DesiredColumnDisplayIndex + 1;
                            }

                            foreach (var colToAssignIndices in colsNotInOrder)
                            {
                                colToAssignIndices.DesiredColumnDisplayIndex = currentIndex;
                                colToAssignIndices.ActualColumnDisplayIndex = currentIndex;
                                currentIndex += 1;
                            }

                            // Entries are added in desired order; when a name repeats in the file,
                            // the later entry's values overwrite the earlier one.
                            foreach (ColumnInformation aColInfo in safeList.OrderBy(y => y.DesiredColumnDisplayIndex))
                            {
                                bool colAlreadyExists = false;

                                foreach (ColumnInformation aMyColInf in myListOfColumns)
                                {
                                    if (aMyColInf.ColumnName == aColInfo.ColumnName)
                                    {
                                        colAlreadyExists = true;
                                        aMyColInf.ActualColumnDisplayIndex = aColInfo.ActualColumnDisplayIndex;
                                        aMyColInf.ColumnDisplayName = aColInfo.ColumnDisplayName;
                                        aMyColInf.ColumnWidth = aColInfo.ColumnWidth;
                                        aMyColInf.DesiredColumnDisplayIndex = aColInfo.DesiredColumnDisplayIndex;
                                        aMyColInf.IsColumnVisible = aColInfo.IsColumnVisible;
                                        aMyColInf.ListName = aColInfo.ListName;
                                        aMyColInf.IsListColumn = aColInfo.IsListColumn;
                                        aMyColInf.SectorType = aColInfo.SectorType;
                                        aMyColInf.SectorNumber = aColInfo.SectorNumber;
                                        aMyColInf.IsDeltaAble = aColInfo.IsDeltaAble;
                                        aMyColInf.DeltaMode = aColInfo.DeltaMode;
                                        aMyColInf.DeltaReference = aColInfo.DeltaReference;
                                        break;
                                    }
                                }

                                if (!colAlreadyExists)
                                {
                                    // Applies only to entries not already present, renaming both
                                    // the column name and the list name.
                                    if (aColInfo.ColumnName.Contains("TestSectorList2"))
                                    {
                                        aColInfo.ColumnName = aColInfo.ColumnName.Replace("TestSectorList2", "SectorsAndSpeedTraps");
                                        aColInfo.ListName = aColInfo.ListName.Replace("TestSectorList2", "SectorsAndSpeedTraps");
                                    }
                                    myListOfColumns.Add(aColInfo);
                                }
                            }
                        }
                        else if (scoreboardDGVNode.ChildNodes[j].Name == "RowList")
                        {
                            // Iterates the children of the ScoreboardDGV node, which is where
                            // SaveToXML writes the RowInformation elements.
                            for (int k = 0; k <= scoreboardDGVNode.ChildNodes.Count - 1; k++)
                            {
                                if (scoreboardDGVNode.ChildNodes[k].Name == "RowInformation")
                                {
                                    RowInformation aRowInfo = new RowInformation();
                                    aRowInfo.LoadFromXML((System.Xml.XmlElement)scoreboardDGVNode.ChildNodes[k]);

                                    // A repeated row ID updates the existing entry.
                                    if (myListOfRows.ContainsKey(aRowInfo.RowID))
                                    {
                                        myListOfRows[aRowInfo.RowID].IsRowHighlighted = aRowInfo.IsRowHighlighted;
                                        myListOfRows[aRowInfo.RowID].RowHeight = aRowInfo.RowHeight;
                                    }
                                    else
                                    {
                                        myListOfRows.Add(aRowInfo.RowID, aRowInfo);
                                    }
                                }
                            }
                        }
                        else if (scoreboardDGVNode.ChildNodes[j].Name == "ColumnHeaderHeight")
                        {
                            // int.Parse throws on a malformed value, which ends the load.
                            this.ColumnHeadersHeight = int.Parse(scoreboardDGVNode.ChildNodes[j].InnerText);
                        }
                        else if (scoreboardDGVNode.ChildNodes[j].Name == "AreAllRowsHighlighted")
                        {
                            this.AreAllRowsHighlighted = bool.Parse(scoreboardDGVNode.ChildNodes[j].InnerText);

                            // Also marks every current item highlighted.
                            if (this.AreAllRowsHighlighted)
                            {
                                HighlightAllRows();
                            }
                        }
                    }

                    myList.LoadFromXML((System.Xml.XmlElement)scoreboardDGVNode);
                    this.LoadAdditionalInfoFromXML((System.Xml.XmlElement)scoreboardDGVNode);
                }
            }

            // Rebuilds with the LoadFromXml update type, so columns for properties missing from
            // the file stay visible.
            this.AddColumnsAfterNewDataSource(eUpdateType.LoadFromXml);

            // Restores the header sort position when the sort property has a grid column.
            if (this.Columns.Contains(myList.SortString))
            {
                var aCol = this.Columns[myList.SortString];

                if (aCol != null)
                {
                    SortColumnIndex = aCol.Index;
                }

            }
        }

        /// <summary>
        /// Rebinds the grid to a fresh BindingSource over the same list. With
        /// shouldSaveColumnConfig, the layout is saved to a temporary file, the DataSourceChanged
        /// rebuild is suppressed, the layout is reloaded from the file (which rebuilds the columns)
        /// and the file is deleted. Without it, the rebind triggers the ordinary rebuild and
        /// columns are autosized. The first displayed column and row are restored while still in
        /// range, and rows are autosized.
        /// </summary>
        public void ResetBS(bool shouldSaveColumnConfig)
        {
            string colConfigFileName = null;

            if (shouldSaveColumnConfig)
            {
                // Random file name in the temporary directory.
                colConfigFileName = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik").TrimEnd('\\') + "\\" + rand.Next().ToString() + ".txt";
                SaveColumnConfig(colConfigFileName);
            }

            // Holds the first displayed column index, restored at the end.
            int currentVerticalPosition = this.FirstDisplayedScrollingColumnIndex;
            // Holds the first displayed row index.
            int currentHorizontalPosition = this.FirstDisplayedScrollingRowIndex;

            this.DataSource = null;
            myBs.Dispose();

            myBs = new BindingSource();
            myBs.DataSource = myList;

            if (shouldSaveColumnConfig)
            {
                // Prevents the eventRaised rebuild here, because LoadColumns rebuilds from the
                // saved layout.
                this.DataSourceChanged -= AddColumnsAfterNewDataSource;
            }
            this.DataSource = myBs;

            if (shouldSaveColumnConfig)
            {
                LoadColumns(colConfigFileName);
                try
                {
                    // A failed delete is ignored.
                    System.IO.File.Delete(colConfigFileName);
                }
                catch { }

            }

            if (shouldSaveColumnConfig)
            {
                this.DataSourceChanged += AddColumnsAfterNewDataSource;
            }

            if (!shouldSaveColumnConfig)
            {
                AutoResizeColumns();
            }

            if (AutoSizeColumnsEachRefresh)
            {
                AutoResizeColumns();
            }

            try
            {
                // Each position is restored only while it is within the new column or row count; a
                // failure is logged.
                if (currentVerticalPosition >= 0 & currentVerticalPosition < ColumnCount)
                {
                    this.FirstDisplayedScrollingColumnIndex = currentVerticalPosition;
                }

                if (currentHorizontalPosition >= 0 & currentHorizontalPosition < RowCount)
                {
                    this.FirstDisplayedScrollingRowIndex = currentHorizontalPosition;
                }
            }
            catch (Exception ex)
            {
				logger.Error(ex, "{F231195C-6C8F-45A4-A066-2222D45BAC28}", "Error resetting binding source in Scorebaord DGV");
            }

            AutoResizeRows();
        }

        public void ResetBS()
        {
            ResetBS(true);
        }

        #endregion
        #endregion

        #region "SpeedAndUnits"

        /// <summary>
        /// Display settings pushed to every TimeDataType of every item when they change, and to
        /// each item as it is added.
        /// </summary>
        private bool myIsInSeconds = true;
        private bool _isInSpeed = false;
        private double _trackLength;

        

        /// <summary>
        /// All items are re-formatted only when the value actually changes.
        /// </summary>
        public bool IsInSeconds
        {
            get { return myIsInSeconds; }
            set
            {
                if (value != myIsInSeconds)
                {
                    myIsInSeconds = value;
                    UpdateAllTimeDataTypeItems(myIsInSeconds, eUpdateTimeDataTypeMode.IsSeconds);
                }
            }
        }

        public bool IsInSpeed
        {
            get { return _isInSpeed; }
            set
            {
                if (value != _isInSpeed)
                {
                    _isInSpeed = value;
                    UpdateAllTimeDataTypeItems(_isInSpeed, eUpdateTimeDataTypeMode.IsSpeed);
                }
            }
        }

        /// <summary>
        /// Length used in speed calculations, pushed to every TimeDataType.
        /// </summary>
        public double TrackLength
        {
            get
            {
                return _trackLength;
            }

            set
            {
                if (value != _trackLength)
                {
                    _trackLength = value;
                    UpdateAllTimeDataTypeItems(_trackLength, eUpdateTimeDataTypeMode.LengthForSpeedCalculation);
                }
            }



        }

        /// <summary>
        /// Applies one display setting to every TimeDataType property and list element of every
        /// item in OriginalList, then repaints. With an empty list nothing happens; items added
        /// later get the current settings from HandleListChangedEvent.
        /// </summary>
        public void UpdateAllTimeDataTypeItems(object value, eUpdateTimeDataTypeMode updateMode)
        {
            if (myList.Count > 0)
            {
                var listOfProps = GetPropertyInfoList();
                var originalList = myList.OriginalList;
                foreach (T item in originalList)
                {
                    UpdateItem(item, listOfProps, value, updateMode);
                }

                this.Refresh();
            }
        }

        /// <summary>
        /// Each element of a list property is updated. Items implementing ISecondsFormatItem are
        /// also given the seconds setting.
        /// </summary>
        private void UpdateItem(T anObjectToUpdate, List<TimeDataTypePropertyInformation> aListOfProps, object value, eUpdateTimeDataTypeMode updateMode)
        {
            foreach (TimeDataTypePropertyInformation aTdt in aListOfProps)
            {
                if (aTdt.IsList == false)
                {
                    UpdateTimeDataTypeFlag(value, updateMode, (TimeDataType)aTdt.PropInfo.GetValue(anObjectToUpdate));
                }
                else
                {
                    foreach (TimeDataType aSegTdt in (List<TimeDataType>)aTdt.PropInfo.GetValue(anObjectToUpdate))
                    {
                        UpdateTimeDataTypeFlag(value, updateMode, aSegTdt);
                    }
                }
            }

            if (updateMode == eUpdateTimeDataTypeMode.IsSeconds && typeof(ISecondsFormatItem).IsAssignableFrom(anObjectToUpdate.GetType()))
            {
                ((ISecondsFormatItem)anObjectToUpdate).UpdateIsInSeconds((bool)value);
            }
        }

        /// <summary>
        /// value must match the mode: bool for IsSeconds and IsSpeed, double for
        /// LengthForSpeedCalculation, or the cast throws.
        /// </summary>
        private void UpdateTimeDataTypeFlag(object value, eUpdateTimeDataTypeMode updateMode, TimeDataType timeDataType)
        {
            switch (updateMode)
            {
                case eUpdateTimeDataTypeMode.IsSeconds:
                    timeDataType.SetDisplayInSeconds((bool)value);
                    break;
                case eUpdateTimeDataTypeMode.IsSpeed:
                    timeDataType.SetDisplaySpeed((bool)value);
                    break;
                case eUpdateTimeDataTypeMode.LengthForSpeedCalculation:
                    timeDataType.SetLengthForSpeedCalculation((double)value);
                    break;
            }
        }

        /// <summary>
        /// Finds properties of the item type that are exactly TimeDataType (properties typed as a
        /// subclass do not match) or assignable to List&lt;TimeDataType&gt;, and flags each as
        /// single or list.
        /// </summary>
        protected List<TimeDataTypePropertyInformation> GetPropertyInfoList()
        {
            List<TimeDataTypePropertyInformation> listOfTimeDataTypeProperties = new List<TimeDataTypePropertyInformation>();

            PropertyDescriptorCollection itemProperties = TypeDescriptor.GetProperties(GetItemType());

            foreach (PropertyDescriptor aProp in itemProperties)
            {

                if (aProp.PropertyType == typeof(TimeDataType))
                {
                    listOfTimeDataTypeProperties.Add(new TimeDataTypePropertyInformation(aProp, false));
                }

                if (typeof(List<TimeDataType>).IsAssignableFrom(aProp.PropertyType))
                {
                    listOfTimeDataTypeProperties.Add(new TimeDataTypePropertyInformation(aProp, true));
                }
            }

            return listOfTimeDataTypeProperties;
        }

        /// <summary>
        /// On ItemAdded, applies the current seconds, speed and track-length settings and
        /// re-applies the active column deltas. Highlight is restored next: all-highlighted wins,
        /// then a stored row entry; otherwise a new entry with height 25 and the item's own flag is
        /// stored. The flag set at the end makes the next smart tick re-sort.
        /// </summary>
        protected virtual void HandleListChangedEvent(object sender, ListChangedEventArgs e)
        {
            if (e.ListChangedType == ListChangedType.ItemAdded)
            {
                var anItemAdded = myList[e.NewIndex];

                UpdateItem(anItemAdded, GetPropertyInfoList(), myIsInSeconds, eUpdateTimeDataTypeMode.IsSeconds);
                UpdateItem(anItemAdded, GetPropertyInfoList(), _isInSpeed, eUpdateTimeDataTypeMode.IsSpeed);
                UpdateItem(anItemAdded, GetPropertyInfoList(), _trackLength, eUpdateTimeDataTypeMode.LengthForSpeedCalculation);

                HandleDeltaForNewRow(anItemAdded);

                if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
                {
                    if (AreAllRowsHighlighted)
                    {
                        ((IHighlightRow)anItemAdded).IsRowHightLighted = true;
                    }
                    else if (myListOfRows.ContainsKey(anItemAdded.ItemID))
                    {
                        ((IHighlightRow)anItemAdded).IsRowHightLighted = myListOfRows[anItemAdded.ItemID].IsRowHighlighted;
                    }
                    else
                    {
                        myListOfRows.Add(anItemAdded.ItemID, new RowInformation(anItemAdded.ItemID, 25, ((IHighlightRow)anItemAdded).IsRowHightLighted));
                    }
                }

                _rowsAdded = true;
            }
        }

        /// <summary>
        /// Returns the TimeDataType behind a cell when its column's value type is TimeDataType,
        /// otherwise null.
        /// </summary>
        protected TimeDataType GetTimeDataTypeCellObjectFromIndices(int aRowIndex, int aColumnIndex)
        {
            Type t = this.Columns[aColumnIndex].ValueType;

            if (typeof(TimeDataType).IsAssignableFrom(t))
            {
                T aRow = (T)this.Rows[aRowIndex].DataBoundItem;
                string aPropName = this.Columns[aColumnIndex].DataPropertyName;

                return GetTimeDataTypeVariable(aPropName, aRow);
            }
			else
			{
				return null;
			}
        }

        /// <summary>
        /// Resolves a property name to a TimeDataType on a container: "List[i]" reads element i of
        /// the list property, and other names read the property itself. The property must exist on
        /// GetItemType(); an index out of range, a missing property, or any exception such as a
        /// failed cast returns null.
        /// </summary>
        public TimeDataType GetTimeDataTypeVariable(string aPropName, T aContainer)
        {
            try
            {
                if (aPropName.Contains("["))
                {
                    // Example: "Sectors[2]" reads element 2 of Sectors, since
                    // GetListIndexFromColumnName gives 3 and one is subtracted.
                    string listName = GetListNameFromColumnName(aPropName);

                    if (GetItemType().GetProperty(listName) == null)
                    {
                        return null;
                    }
                    else
                    {
                        int idx = GetListIndexFromColumnName(aPropName) - 1;
                        if (idx < 0)
                        {
                            return null;
                        }

                        IList aList = (IList)aContainer.GetType().GetProperty(listName).GetValue(aContainer, null);

                        if (idx >= aList.Count)
                        {
                            return null;
                        }

                        return (TimeDataType)aList[idx];
                    }
                }
                else
                {
                    if (GetItemType().GetProperty(aPropName) == null)
                    {
                        return null;
                    }
                    else
                    {
                        return (TimeDataType)aContainer.GetType().GetProperty(aPropName).GetValue(aContainer, null);
                    }
                }
            } catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Clears the delta of every TimeDataType property column found among the list's property
        /// descriptors.
        /// </summary>
        public void ClearAllColumnsDelta()
        {
            var propertyList = myList.GetItemProperties(null);

            foreach (PropertyDescriptor aProp in propertyList)
            {
                if (typeof(TimeDataType).IsAssignableFrom(aProp.PropertyType))
                {
                    ClearDeltaFromColumn(aProp.Name);
                }
            }
        }

        /// <summary>
        /// Sets every TimeDataType property column to delta against the given item.
        /// </summary>
        protected void SetAllColumnsToDelta(T aReferenceContainer, TimeDataType.eDeltaValueDisplayMode aDeltaMode)
        {
            var propertyList = myList.GetItemProperties(null);

            foreach (PropertyDescriptor aProp in propertyList)
            {
                if (typeof(TimeDataType).IsAssignableFrom(aProp.PropertyType))
                {
                    SetColumnToDelta(aProp.Name, aReferenceContainer, aDeltaMode);
                }
            }
        }

        /// <summary>
        /// Same as the other overload, but finds the reference item by ID.
        /// </summary>
        public void SetAllColumnsToDelta(string aReferenceID, TimeDataType.eDeltaValueDisplayMode aDeltaMode)
        {
            var propertyList = myList.GetItemProperties(null);

            foreach (PropertyDescriptor aProp in propertyList)
            {
                if (typeof(TimeDataType).IsAssignableFrom(aProp.PropertyType))
                {
                    SetColumnToDelta(aProp.Name, aReferenceID, aDeltaMode);
                }
            }
        }

        /// <summary>
        /// Finds the reference item by ID in OriginalList; with no match nothing changes.
        /// </summary>
        protected void SetColumnToDelta(string aPropName, string aReferenceID, TimeDataType.eDeltaValueDisplayMode aDeltaMode)
        {
            foreach (T aContainer in myList.OriginalList)  
            {
                IIdentifiableDataContainer aReferenceContainer = (IIdentifiableDataContainer)aContainer;

                if (aReferenceContainer.ItemID == aReferenceID)
                {
                    SetColumnToDelta(aPropName, aReferenceContainer, aDeltaMode);
                    return;
                }
            }
        }

        /// <summary>
        /// Makes aReferenceContainer the reference for one column. The mode and reference ID are
        /// stored on the column entry, and every item's value gets a delta against the reference
        /// value and the column's current min and max. The reference item is marked as reference,
        /// and for category-specific values, items in another Category are set Hidden. If the
        /// reference item has no value for the property, nothing changes.
        /// </summary>
        protected void SetColumnToDelta(string aPropName, IIdentifiableDataContainer aReferenceContainer, TimeDataType.eDeltaValueDisplayMode aDeltaMode)
        {
            var tdt = GetTimeDataTypeVariable(aPropName, (T)aReferenceContainer);

            if (tdt == null)
            {
                return;
            }

            double aRefValue = tdt.GetReferenceValue();

            foreach (ColumnInformation aCol in myListOfColumns)
            {
                if (aCol.ColumnName == aPropName)
                {
                    aCol.DeltaMode = aDeltaMode;
                    aCol.DeltaReference = aReferenceContainer.ItemID;

                    break;
                }
            }

            // Min and max cover the items in the bound list.
            double[] minAndMax = GetMinAndMaxValuesForProperty(aPropName);

            foreach (T aContainer in myList.OriginalList)
            {
                var tdtB = GetTimeDataTypeVariable(aPropName, aContainer);

                if (tdtB != null)
                {
                    //we need to account for the items not being part of the category
                    if (tdtB.IsCategorySpecific && !object.Equals(ReflectionHelpers.GetPropValue(aContainer, "Category"), ReflectionHelpers.GetPropValue(aReferenceContainer, "Category")))
                    {
                        tdtB.SetAsDelta(aRefValue, minAndMax[0], minAndMax[1], TimeDataType.eDeltaValueDisplayMode.Hidden);
                    }
                    else
                    {
                        if ((object)aContainer == (object)aReferenceContainer)
                        {
                            tdtB.SetAsDeltaReference(aDeltaMode);
                        }
                        else
                        {
                            tdtB.SetAsDelta(aRefValue, minAndMax[0], minAndMax[1], aDeltaMode);
                        }
                    }
                }
            }

            if (this.Columns.Contains(aPropName))
            {
                InvalidateColumn(this.Columns[aPropName].Index);
            }
        }

        /// <summary>
        /// Sets the column entry's mode to None while keeping its reference ID, clears each item's
        /// delta and repaints the column if it is shown.
        /// </summary>
        protected void ClearDeltaFromColumn(string aPropName)
        {
            foreach (ColumnInformation aCol in myListOfColumns)
            {
                if (aCol.ColumnName == aPropName)
                {
                    aCol.DeltaMode = TimeDataType.eDeltaValueDisplayMode.None;
                    break;
                }
            }

            foreach (T aContainer in myList.OriginalList)
            {
                var tdtB = GetTimeDataTypeVariable(aPropName, aContainer);

                if (tdtB != null)
                {
                    tdtB.ClearDelta();
                }
            }

            if (this.Columns.Contains(aPropName))
            {
                InvalidateColumn(this.Columns[aPropName].Index);
            }
        }

        /// <summary>
        /// Re-applies every active delta column across all items, so the new item gets its delta
        /// and the min and max are recomputed.
        /// </summary>
        protected void HandleDeltaForNewRow(IIdentifiableDataContainer anItemAdded)
        {
            foreach (ColumnInformation aCol in myListOfColumns)
            {
                if (aCol.DeltaMode > TimeDataType.eDeltaValueDisplayMode.None)
                {
                    SetColumnToDelta(aCol.ColumnName, aCol.DeltaReference, aCol.DeltaMode);
                }
            }
        }

        /// <summary>
        /// Pushes a new reference value with fresh min and max to every item's value for the
        /// property, then repaints the column; errors are logged.
        /// </summary>
        public void UpdateAllDeltas(string aPropertyName, double aRefValue)
        {
            try
            {
                double[] minAndMax = GetMinAndMaxValuesForProperty(aPropertyName);

                foreach (T aContainer in myList.OriginalList)
                {
                    var tdtB = GetTimeDataTypeVariable(aPropertyName, aContainer);

                    if (tdtB != null)
                    {
                        tdtB.UpdateReferenceValue(aRefValue, minAndMax[0], minAndMax[1]);
                    }
                }

                if (this.Columns.Contains(aPropertyName))
                {
                    this.InvalidateColumn(this.Columns[aPropertyName].Index);
                }

            }
            catch (Exception ex)
            {
                logger.Error(ex, "{FAFE008B-D0F2-4725-AE6F-E81DC837134D}", "Error UpdateAllDeltas");
            }
        }

        /// <summary>
        /// Returns {min, max} over items in myList, ignoring double.MaxValue, double.MinValue, NaN
        /// and infinities. Example: 61.2, NaN and 59.8 give {59.8, 61.2}; with no valid values the
        /// result stays {double.MaxValue, double.MinValue}.
        /// </summary>
        private double[] GetMinAndMaxValuesForProperty(string aPropName)
        {
            double minValue = double.MaxValue;
            double maxValue = double.MinValue;

            foreach (T aContainer in myList)
            {
                var tdt = GetTimeDataTypeVariable(aPropName, aContainer);

                if (tdt != null)
                {
                    double tdtValue = tdt.Value;

                    if (tdtValue != double.MaxValue && tdtValue != double.MinValue && !double.IsNaN(tdtValue) && !double.IsInfinity(tdtValue))
                    {
                        if (tdtValue > maxValue)
                        {
                            maxValue = tdtValue;
                        }

                        if (tdtValue < minValue)
                        {
                            minValue = tdtValue;
                        }
                    }
                }
            }

            return new double[] { minValue, maxValue };
        }

        /// <summary>
        /// For each TimeDataType property whose value on the sample item is in delta mode, re-reads
        /// the reference value and recomputes all deltas. Each property's failure is logged
        /// separately, so the others still refresh.
        /// </summary>
        public void RefreshAllDeltaRows()
        {
            try
            {
                var properties = myList.GetItemProperties(null);

                var aT = GetDataContainer();

                if (aT != null)
                {
                    foreach (PropertyDescriptor aPropDescriptor in properties)
                    {
                        try
                        {
                            if (typeof(TimeDataType).IsAssignableFrom(aPropDescriptor.PropertyType))
                            {
                                var aTimeDataType = GetTimeDataTypeVariable(aPropDescriptor.Name, aT);

                                if (aTimeDataType != null)
                                {
                                    if (aTimeDataType.DeltaValueDisplayMode != TimeDataType.eDeltaValueDisplayMode.None)
                                    {
                                        double aRefValue = GetReferenceValue(aPropDescriptor.Name);
                                        UpdateAllDeltas(aPropDescriptor.Name, aRefValue);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            logger.Error(ex, "{A88D5636-EA5D-48B0-BD5A-EB39DA7E0062}", "Error RefreshAllDeltaRows");
                        }
                    }
                }

            } catch (Exception ex)
            {
                logger.Error(ex, "{A3E75D55-448E-4443-A694-4F6890AF58F1}", "Error RefreshAllDeltaRows");
            }
        }

        /// <summary>
        /// Value of the first item in OriginalList marked as reference, or double.MaxValue when
        /// none is.
        /// </summary>
        private double GetReferenceValue(string aPropName)
        {
            foreach (T aContainer in myList.OriginalList)
            {
                var tdt = GetTimeDataTypeVariable(aPropName, aContainer);

                if (tdt != null)
                {
                    if (tdt.IsReference)
                    {
                        return tdt.Value;
                    }
                }
			}

            return double.MaxValue;
        }

        #endregion

        #region "Logic Functions for Scoreboard"

        /// <summary>
        /// Marks every item in myList highlighted and sets AreAllRowsHighlighted so added items
        /// follow. When the grid has no rows the items are left as they are, but the flag is still
        /// set.
        /// </summary>
        public void HighlightAllRows()
        {
            if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
            {
                for (int i = 0; i <= this.Rows.Count - 1; i++)
                {
                    foreach (T aContainer in myList)
                    {
                        ((IHighlightRow)aContainer).IsRowHightLighted = true;
                    }
                }

                AreAllRowsHighlighted = true;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Reverse of HighlightAllRows; when the grid has no rows, only the flag is cleared.
        /// </summary>
        public void UnHighlightAllRows()
        {
            if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
            {
                for (int i = 0; i <= this.Rows.Count - 1; i++)
                {
                    foreach (T aContainer in myList)
                    {
                        ((IHighlightRow)aContainer).IsRowHightLighted = false;
                    }
                }

                AreAllRowsHighlighted = false;
                this.Invalidate();
            }
        }

		#endregion

		#region "Interface Implementation Functions"

		/// <summary>
		/// Stores the averaging counts used by the \x, \%, \w and \m header escapes and re-expands
		/// all headers.
		/// </summary>
		public void HandleOptionsUIMessage(UserOptionsUIUpdateMessage anOptionsUIMessage)
        {
            myBestXAvgLapsCount = anOptionsUIMessage.BestXQuantity;
            myBestXPercentAvgLapsCount = anOptionsUIMessage.BestXPercentQuantity;
            myMovingWindowSize = anOptionsUIMessage.MovingAvgWindow;
            myBestXInMovingCount = anOptionsUIMessage.MovingAvgBestX;
            RefreshColumnNames();
        }

		#endregion

		#region Selecting cell contents with control space

		/// <summary>
		/// Ctrl+C copies the remembered cell's value when no cell is selected; the selection
		/// handlers below deselect single label cells, so the grid has no selection of its own to
		/// copy.
		/// </summary>
		private void ScoreboardDGV_KeyUp(object sender, KeyEventArgs e)
		{
			if (mySelectedCell is not null && mySelectedCell.Value is not null && this.SelectedCells.Count == 0 && e.Control && e.KeyCode == Keys.C)
			{
				Clipboard.SetDataObject(mySelectedCell.Value.ToString(), true);
			}
		}

		/// <summary>
		/// The last single label cell the user picked; it is kept after its selection is removed.
		/// </summary>
		private DataGridViewCell mySelectedCell;
		/// <summary>
		/// After a click on a single label cell without Ctrl, the cell is remembered and
		/// deselected, so it is painted in its normal back colour rather than HHLabelCell's red
		/// selection fill.
		/// </summary>
		private void ScoreboardDGV_MouseUp(object sender, MouseEventArgs e)
		{
			if (this.SelectedCells.Count == 1 && Control.ModifierKeys != Keys.Control && this.SelectedCells[0] is HHLabelCell)
			{
				mySelectedCell = this.SelectedCells[0];
				this.SelectedCells[0].Selected = false;
			}
		}

		/// <summary>
		/// A single selected label cell is remembered and, when no mouse button is down, deselected
		/// at once. When more cells become selected, the remembered cell is selected again so it
		/// joins the range.
		/// </summary>
		private void ScoreboardDGV_SelectionChanged(object sender, EventArgs e)
		{
			if (this.SelectedCells.Count == 1 && this.SelectedCells[0] is HHLabelCell)
			{
				mySelectedCell = this.SelectedCells[0];
				if (Control.MouseButtons == MouseButtons.None)
				{
					mySelectedCell = this.SelectedCells[0];
					this.SelectedCells[0].Selected = false;
				}
			}
			else if (this.SelectedCells.Count > 1 && this.mySelectedCell is not null)
			{
				// SetSelectedCellCore is DataGridView's protected method for changing one cell's
				// selection state.
				this.SetSelectedCellCore(mySelectedCell.ColumnIndex, mySelectedCell.RowIndex, true);
			}
		}

		#endregion

		#region "Third Party Update Functions"

		/// <summary>
		/// Marks a column as changed, so the next smart tick repaints it and re-sorts if it is the
		/// sort column.
		/// </summary>
		public void NotifyColumnChanged(string aName)
        {
            if (!myListOfColumnsUpdated.Contains(aName))
            {
                myListOfColumnsUpdated.Add(aName);
            }
        }

        /// <summary>
        /// Pair with ResumeBinding; suspends layout and the BindingSource around batches of
        /// changes.
        /// </summary>
        public void SuspendBinding()
        {
            base.SuspendLayout();
            myBs.SuspendBinding();

        }

        public void ResumeBinding()
        {
            myBs.ResumeBinding();
            base.ResumeLayout();
        }

        /// <summary>
        /// Sets a value, keeping its current best type and allowing highlight changes, then
        /// finishes the update.
        /// </summary>
        public void UpdateTimeDataTypeValue(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue)
        {
            UpdateTimeDataTypeValue(aTimeDataType, aDataContainer, aPropertyName, aValue, true);
        }

        /// <summary>
        /// allowHighlightChange is passed on to TimeDataType.SetValue; exceptions are logged.
        /// </summary>
        public void UpdateTimeDataTypeValue(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue, bool allowHighlightChange)
        {
            try
            {
                aTimeDataType.SetValue(aValue, aTimeDataType.InstanceBestType, allowHighlightChange);
                FinishUpdatingTimeDataType(aTimeDataType, aPropertyName, aValue);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{FA2B86F4-8B6F-4A5D-87C7-71574ABAB84B}", "Error updating TimeDataTypeValue");
            }
        }

        /// <summary>
        /// Sets a value while keeping its best-type state.
        /// </summary>
        public void UpdateTimeDataTypeValue_LeaveBest(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue)
        {
            try
            {
                aTimeDataType.SetValue_LeaveBest(aValue);
                FinishUpdatingTimeDataType(aTimeDataType, aPropertyName, aValue);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{E5A9BB8B-24C3-4ABD-BCAE-8A39D33FDC6B}", "Error updating TimeDataType value");
            }
        }

        /// <summary>
        /// Sets a value together with an explicit best type.
        /// </summary>
        public void UpdateBestableTimeDataTypeValue(TimeDataType aTimeDataType, T aDataContainer, string aPropertyName, double aValue, eBestType aBestType)
        {
            try
            {
                aTimeDataType.SetValue(aValue, aBestType);
                FinishUpdatingTimeDataType(aTimeDataType, aPropertyName, aValue);
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{23B2A6AA-E514-40F1-B4E3-49B5FEF653D4}", "Error updating TimeDataType value");
            }
        }

        /// <summary>
        /// After a value change, a new value on the reference item becomes the reference for all
        /// deltas. A non-reference value outside the item's MinValue and MaxValue recomputes all
        /// deltas so the bounds follow. The column is always marked changed for the next tick.
        /// </summary>
        private void FinishUpdatingTimeDataType(TimeDataType aTimeDataType, string aPropertyName, double aValue)
        {
            if (aTimeDataType.DeltaValueDisplayMode > TimeDataType.eDeltaValueDisplayMode.None && aTimeDataType.IsReference)
            {
                UpdateAllDeltas(aPropertyName, aValue);
            }
            else if (aTimeDataType.DeltaValueDisplayMode > TimeDataType.eDeltaValueDisplayMode.None)
            {
                if (aValue < aTimeDataType.MinValue || aValue > aTimeDataType.MaxValue)
                {
                    UpdateAllDeltas(aPropertyName, aTimeDataType.GetReferenceValue());
                }
            }

            NotifyColumnChanged(aPropertyName);
        }

        #endregion


        #region Usercontrol WinForms overrides

        /// <summary>
        /// Becoming visible requests a full repaint on the next tick.
        /// </summary>
        private void ScoreboardDGV_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                ForceScoreboardRedraw();
            }
        }

        

        public void RefreshDGV()
        {
            this.AutoResizeRows();
        }

        /// <summary>
        /// Cell of the row whose column has the given display index, or null.
        /// </summary>
        protected DataGridViewCell GetCellOfGivenDisplayIndex(int anIndex, DataGridViewRow aRow)
        {
            foreach (DataGridViewCell aCell in aRow.Cells)
            {
                if (aCell.OwningColumn.DisplayIndex == anIndex)
                {
                    return aCell;
                }
            }

            return null;
        }

        /// <summary>
        /// Grid column with the given display index, or null.
        /// </summary>
        protected DataGridViewColumn GetColumnOfGivenDisplayIndex(int anIndex)
        {
            foreach (DataGridViewColumn aCol in this.Columns)
            {
                if (aCol.DisplayIndex == anIndex)
                {
                    return aCol;
                }
            }

            return null;
        }

        /// <summary>
        /// Overridable tyre colour used by the JSON export; white by default.
        /// </summary>
        protected virtual Color GetTyreColour(string aTyreID)
        {
            return Color.White;
        }

		/// <summary>
		/// Builds a JSON table of the grid, or returns null when it has no rows. Included columns
		/// are visible, not named "AverageLaptime" and have header text, and each gets a width
		/// percentage from the longest text in its header and cells. Rows become dictionaries keyed
		/// by property name without brackets, with per-cell highlight colours, the row highlight
		/// flag and a running DT_RowId. Sort position and direction are reported for the column
		/// matching the list's sort property.
		/// </summary>
		public virtual JSONTableItem GetJSONTableItem(string tableName, bool useHighlightedRowColours)
		{
			//nothing to report
			if (RowCount <= 0) return null;

			List<JSONTableColumnInfo> safeList = new List<JSONTableColumnInfo>();

			List<double> charLengthsOfStrings = new List<double>();
			double listTotal = 0;

			// Character lengths are gathered in Columns collection order.
			foreach (DataGridViewColumn aCol in Columns)
			{
				if (aCol.Visible && aCol.Name != "AverageLaptime" && aCol.HeaderText.Length != 0)
				{
					double maxCharLength = double.MinValue;
					maxCharLength = aCol.HeaderText.Length;

					foreach (DataGridViewRow aRow in Rows)
					{
						if (aRow.Cells[aCol.Index].Value != null)
							maxCharLength = Math.Max(aRow.Cells[aCol.Index].Value.ToString().Length, maxCharLength);
					}

					if (maxCharLength != double.MinValue)
					{
						// Example: longest texts of 6, 10 and 4 characters give a total of 20 and
						// widths of 30, 50 and 20 percent.
						listTotal += maxCharLength;
						charLengthsOfStrings.Add(maxCharLength);
					}
                    else
					{
						charLengthsOfStrings.Add(0.1);
					}
				}
			}

			int sortIndex = -1;
			string sortDirection = "";
			int columnCounter = 0;

			// Columns are emitted in display order, each taking the next entry of
			// charLengthsOfStrings by counter.
			for (int i = 0; i < ColumnCount; i++)
			{
				DataGridViewColumn aCol = GetColumnOfGivenDisplayIndex(i);

				if (aCol != null && aCol.Visible && aCol.Name != "AverageLaptime" && aCol.HeaderText.Length != 0)
				{
					// TimeDataType, double and int columns are typed Number and all others
					// String_; the key drops the brackets, so "Sectors[2]" becomes "Sectors2".
					safeList.Add(new JSONTableColumnInfo(aCol.HeaderText, (typeof(TimeDataType).IsAssignableFrom(aCol.ValueType) || aCol.ValueType == typeof(double) || aCol.ValueType == typeof(int)) ? ReportingConstants.ColumnTypeEnum.Number : ReportingConstants.ColumnTypeEnum.String_, charLengthsOfStrings[columnCounter] / listTotal * 100, aCol.DataPropertyName.Replace("[", "").Replace("]", "")));

					if (aCol.DataPropertyName == myList.SortString)
					{
						sortIndex = columnCounter;
						// "asc" or "desc" for the sort column, matched by DataPropertyName.
						sortDirection = ((int)myList.SortDirection == (int)ListSortDirection.Ascending) ? "asc" : "desc";
					}

					columnCounter++;
				}
			}

			//Data as list of dictionaries here
			List<Dictionary<string, object>> listOfDataAsDictionary = new List<Dictionary<string, object>>();
			int counter = 0;

			foreach (DataGridViewRow aRow in Rows)
			{
				Dictionary<string, object> aDataRow = new Dictionary<string, object>();
				Dictionary<string, string> highlightCellsDictionary = new Dictionary<string, string>();

				for (int i = 0; i <= aRow.Cells.Count - 1; i++)
				{
					// Cells are read in display order; unlike the column list, a cell is included
					// here even when its header text is empty.
					DataGridViewCell aCell = GetCellOfGivenDisplayIndex(i, aRow);

					if (aCell != null && aCell.Visible && aCell.OwningColumn.Name != "AverageLaptime")
					{
						if (aCell.Value != null)
						{
							if (aCell.Value is TimeDataType)
							{
								aDataRow.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), ((TimeDataType)aCell.Value).ToString(System.Globalization.CultureInfo.InvariantCulture));
							}
							else
							{
								aDataRow.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), aCell.Value.ToStringInvariant());
							}
						}
						else
						{
							aDataRow.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), "");
						}

						// With highlight colours, the normal cell formatting is rerun, and the
						// background is recorded whenever it differs from the plain alternating
						// colour.
						if (useHighlightedRowColours)
						{
							Color[] aBackAndForeground = GetCellFormatColours(this, new DataGridViewCellFormattingEventArgs(aCell.ColumnIndex, aCell.RowIndex, myList[aCell.RowIndex], myList[aCell.RowIndex].GetType(), aCell.Style));

							if (aBackAndForeground != null && aBackAndForeground.Count() == 2)
							{
								if (aBackAndForeground[0] != GetRowBlankColor(aCell.RowIndex))
								{
									highlightCellsDictionary.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetHTMLOfColour(aBackAndForeground[0]));
								}
							}
						}
						else
						{
							// Without them, only category, tyre and delta colours are recorded.
							if (aCell.OwningColumn.DataPropertyName == "Category" && typeof(IFilterableItem).IsAssignableFrom(GetItemType()))
							{
								var anIntegratableScoreboardItem = (IFilterableItem)myList[aRow.Index];

								Color aCatColour = myUICarManager.GetCategoryColour(anIntegratableScoreboardItem.CategoryID);
								if (aCatColour != System.Drawing.Color.Empty)
								{
									highlightCellsDictionary.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), aCatColour.GetHTMLOfColour());
								}
							}
							else if (aCell.OwningColumn.DataPropertyName == "TyreManufacturer" && aCell.Value != null)
							{
								Color aColour = GetTyreColour(aCell.Value.ToString());

								if (aColour != System.Drawing.Color.Empty)
								{
									highlightCellsDictionary.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), aColour.GetHTMLOfColour());
								}
							}
							else if (typeof(TimeDataType).IsAssignableFrom(aCell.OwningColumn.ValueType))
							{
								T aDataContainer = myList[aRow.Index];
								if (aCell.OwningColumn.DataPropertyName.Contains("["))
								{
									string listName = GetListNameFromColumnName(aCell.OwningColumn.DataPropertyName);
									int idx = GetListIndexFromColumnName(aCell.OwningColumn.DataPropertyName) - 1;

									var aListProp = GetItemType().GetProperty(listName);

									if (typeof(IList).IsAssignableFrom(aListProp.PropertyType))
									{
										IList aList = (IList)aListProp.GetValue(aDataContainer, BindingFlags.GetProperty, null, null, null);

										if (idx >= 0 && idx < aList.Count)
										{
											var aTimeDataType = (TimeDataType)aList[idx];

											if (aTimeDataType.DeltaValueDisplayMode != TimeDataType.eDeltaValueDisplayMode.None)
											{
												Color aColor = aTimeDataType.GetColourForDelta();

												if (aColor != System.Drawing.Color.Empty)
												{
													highlightCellsDictionary.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), aColor.GetHTMLOfColour());
												}
											}
										}
									}
								}
								else
								{
									TimeDataType aTimeDataType = (TimeDataType)GetItemType().GetProperty(aCell.OwningColumn.DataPropertyName).GetValue(aDataContainer, BindingFlags.GetProperty, null, null, null);
									if (aTimeDataType.DeltaValueDisplayMode != TimeDataType.eDeltaValueDisplayMode.None)
									{
										Color aColor = aTimeDataType.GetColourForDelta();

										if (aColor != System.Drawing.Color.Empty)
										{
											highlightCellsDictionary.Add(aCell.OwningColumn.DataPropertyName.Replace("[", "").Replace("]", ""), aColor.GetHTMLOfColour());
										}
									}
								}
							}
						}
					}
				}

				// Row highlight flag, when the items support it.
				if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
				{
					IHighlightRow aContainer = (IHighlightRow)myList[aRow.Index];
					aDataRow.Add("highlightRow", aContainer.IsRowHightLighted);
				}
				aDataRow.Add("highlightCells", highlightCellsDictionary);

				// Sequential row ID starting at 0.
				aDataRow.Add("DT_RowId", counter);
				counter++;
				listOfDataAsDictionary.Add(aDataRow);
			}

			// Each item's RowColour as HTML, or null when the items do not implement
			// IHighlightRow.
			List<string> backgroundRowColours = null;

			if (typeof(IHighlightRow).IsAssignableFrom(GetItemType()))
			{
				backgroundRowColours = new List<string>();
				foreach (T aDataContainer in myList)
				{
					IHighlightRow aContainer = (IHighlightRow)aDataContainer;
					backgroundRowColours.Add(aContainer.RowColour.GetHTMLOfColour());
				}
			}

			return new JSONTableItem(listOfDataAsDictionary
							, safeList
							, backgroundRowColours
							, sortIndex
							, sortDirection
							, tableName);
		}

        #endregion

        #region CELLS
        /// <summary>
        /// Result of GetNewListIndexForExpandedList: Index is the actual position (int.MaxValue
        /// when only a desired position is known), DesiredIndex the desired one, plus settings
        /// copied from the column the estimate was based on.
        /// </summary>
        private class EstimatedInformationForColumn
        {
            public int Index;
            public int DesiredIndex;
            public TimeDataType.eDeltaValueDisplayMode DeltaMode;
            public string DeltaReference;
            public bool IsVisible;
            public string ColumnName;

            public EstimatedInformationForColumn(int anIndex, int aDesiredIndex, TimeDataType.eDeltaValueDisplayMode aDeltaMode, string aDeltaReference, bool aIsVisible, string aColName)
            {
                Index = anIndex;
                DesiredIndex = aDesiredIndex;
                DeltaMode = aDeltaMode;
                DeltaReference = aDeltaReference;
                IsVisible = aIsVisible;
                ColumnName = aColName;
            }
        }

        /// <summary>
        /// Header cell whose preferred size is the measured text plus 8 by 4 pixels, with 16 more
        /// in width on the sort column for the glyph; a null value gives (-1, -1).
        /// </summary>
        private class HHHeaderCell : DataGridViewColumnHeaderCell
        {
            protected override Size GetPreferredSize(Graphics graphics, DataGridViewCellStyle cellStyle, int rowIndex, Size constraintSize)
            {
                if (((HHDataGridView)DataGridView).SortColumnIndex == ColumnIndex)
                {
                    if (Value == null)
                    {
                        return new Size(-1, -1);
                    }

                    var cbSize = graphics.MeasureString(Value.ToString(), cellStyle.Font);

                    return new Size((int)Math.Round(cbSize.Width) + 8 + 16, (int)Math.Round(cbSize.Height) + 4);
                }
                else
                {
                    if (Value == null)
                    {
                        return new Size(-1, -1);
                    }

                    var cbSize = graphics.MeasureString(Value.ToString(), cellStyle.Font);

                    return new Size((int)Math.Round(cbSize.Width) + 8, (int)Math.Round(cbSize.Height) + 4);
                }
            }
        }

        /// <summary>
        /// Column type for label cells; GetPreferredWidth defers to the base class.
        /// </summary>
        private class HHLabelColumn : DataGridViewColumn
        {
            public override int GetPreferredWidth(DataGridViewAutoSizeColumnMode autoSizeColumnMode, bool fixedHeight)
            {
                return base.GetPreferredWidth(autoSizeColumnMode, fixedHeight);
            }
        }

        /// <summary>
        /// Column type for textbox cells; GetPreferredWidth defers to the base class.
        /// </summary>
        private class HHTextboxColumn : DataGridViewTextBoxColumn
        {
            public override int GetPreferredWidth(DataGridViewAutoSizeColumnMode autoSizeColumnMode, bool fixedHeight)
            {
                return base.GetPreferredWidth(autoSizeColumnMode, fixedHeight);
            }
        }

        /// <summary>
        /// Read-only cell drawn by hand. Its preferred size is the measured text plus 12 by 4
        /// pixels; the header row and empty cells report the height of "A" plus 4, with width -1.
        /// </summary>
        private class HHLabelCell : DataGridViewCell
        {
            static StringFormat _centerStringFormat = new StringFormat()
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisCharacter, FormatFlags = StringFormatFlags.NoWrap
            };

            protected override Size GetPreferredSize(Graphics graphics, DataGridViewCellStyle cellStyle, int rowIndex, Size constraintSize)
            {
                if (RowIndex == -1)
                {
                    var cbSizeA = graphics.MeasureString("A", cellStyle.Font);

                    return new Size(-1, (int)Math.Round(cbSizeA.Height) + 4);
                }
                else if (Value == null)
                {
                    var cbSizeA = graphics.MeasureString("A", cellStyle.Font);

                    return new Size(-1, (int)Math.Round(cbSizeA.Height) + 4);
                }

                var cbSize = graphics.MeasureString(Value.ToString(), cellStyle.Font);

                return new Size((int)Math.Round(cbSize.Width) + 12, (int)Math.Round(cbSize.Height) + 4);
            }

			/// <summary>
			/// Fills the cell red when it is selected, otherwise in the formatted back colour. It
			/// then draws the text centred on one line with an ellipsis, but only when the grid's
			/// HandleAdditionalDrawingAfterPainting returns true.
			/// </summary>
			protected override void Paint(Graphics graphics, Rectangle clipBounds, Rectangle cellBounds, int rowIndex, DataGridViewElementStates elementState, object value, object formattedValue, string errorText, DataGridViewCellStyle cellStyle, DataGridViewAdvancedBorderStyle advancedBorderStyle, DataGridViewPaintParts paintParts)
            {
                if (DataGridView != null)
                {
                    using (var backBrush = new SolidBrush((elementState & DataGridViewElementStates.Selected) == DataGridViewElementStates.Selected ? Color.Red : cellStyle.BackColor))
                    {
                        graphics.FillRectangle(backBrush, cellBounds);
                    }

                    if (((HHDataGridView)DataGridView).HandleAdditionalDrawingAfterPainting(graphics, cellBounds, this.ColumnIndex, value))
                    {
                        using(var foreBrush = new SolidBrush(cellStyle.ForeColor))
                        {
                            graphics.DrawString(formattedValue.ToString(), cellStyle.Font, foreBrush, cellBounds, _centerStringFormat);
                        }
                        
                    }
                }


            }
        }

        /// <summary>
        /// Editable cell with the same sizing and painting as HHLabelCell, except that the text is
        /// always drawn.
        /// </summary>
        private class HHTextBoxCell : DataGridViewTextBoxCell
        {
            static StringFormat _centerStringFormat = new StringFormat()
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap
            };

            protected override Size GetPreferredSize(Graphics graphics, DataGridViewCellStyle cellStyle, int rowIndex, Size constraintSize)
            {
                if (RowIndex == -1)
                {
                    var cbSizeA = graphics.MeasureString("A", cellStyle.Font);

                    return new Size(-1, (int)Math.Round(cbSizeA.Height) + 4);
                }
                else if (Value == null)
                {
                    var cbSizeA = graphics.MeasureString("A", cellStyle.Font);

                    return new Size(-1, (int)Math.Round(cbSizeA.Height) + 4);
                }

                var cbSize = graphics.MeasureString(Value.ToString(), cellStyle.Font);

                return new Size((int)Math.Round(cbSize.Width) + 12, (int)Math.Round(cbSize.Height) + 4);
            }

            protected override void Paint(Graphics graphics, Rectangle clipBounds, Rectangle cellBounds, int rowIndex, DataGridViewElementStates elementState, object value, object formattedValue, string errorText, DataGridViewCellStyle cellStyle, DataGridViewAdvancedBorderStyle advancedBorderStyle, DataGridViewPaintParts paintParts)
            {
                if (DataGridView != null)
                {
                    using (var backBrush = new SolidBrush((elementState & DataGridViewElementStates.Selected) == DataGridViewElementStates.Selected ? Color.Red : cellStyle.BackColor))
                    {
                        graphics.FillRectangle(backBrush, cellBounds);
                    }

                    using (var foreBrush = new SolidBrush(cellStyle.ForeColor))
                    {
                        graphics.DrawString(formattedValue.ToString(), cellStyle.Font, foreBrush, cellBounds, _centerStringFormat);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Raised after a right double click, with the reference row ID and the resulting mode.
        /// </summary>
        public delegate void DeltaModeChangedEventHandler(string aRowID, TimeDataType.eDeltaValueDisplayMode aDeltaMode);
        /// <summary>
        /// Raised after a double click toggles a row's highlight, with its ID and new state.
        /// </summary>
        public delegate void RowHighlightChangedEventHandler(string aRowID, bool anIsHighlighted);
	}
}
