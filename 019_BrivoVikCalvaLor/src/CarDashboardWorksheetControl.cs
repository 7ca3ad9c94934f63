/*
 * Shows a per-car dashboard worksheet: a ribbon text box picks a reference car, and three tabbed
 * grids (Laps, Pits, Stats) are filled from the ReportHistory of the configured session.
 * RefreshCarLapsTable does all data gathering. It runs when the text box changes, when settings
 * change, on HistoryChanged notifications for the shown car and when the layout loads. It reads
 * everything from _history first, then hands the results to FillCarTables, marshalled to the UI
 * thread when needed. FillCarTables rebuilds the bound DataTables, and the grids' CellPainting and
 * CellFormatting handlers draw positions, trends, compounds and energy bars from those rows,
 * including hidden helper columns. The selected car is the only value persisted in the layout XML,
 * and CloseWorksheet detaches the two event subscriptions taken in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;

namespace BrivoVik.CalvaLor
{
    // Worksheet del plugin CalvaLor: dashboard della car di riferimento;
    // legge da ReportHistory tramite PluginDataStore.
    public class CarDashboardWorksheetControl : UserControl, BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal, IWorksheetControl
    {
        /// <summary>
        /// History of the configured session, replaced by BindHistory when the session ID changes;
        /// volatile, so a read on any thread sees the latest reference assigned.
        /// </summary>
        private volatile ReportHistory _history;

        /// <summary>
        /// The single ribbon bar handed out by GetRibbonBar; its item names get a per-instance
        /// suffix.
        /// </summary>
        private RibbonBar _ribbonBar;

        /// <summary>
        /// Holds the reference car; its TextChanged handler drives selection, tab name, the
        /// published reference car and the refresh.
        /// </summary>
        private TextBoxItem _txtCarLaps;

        /// <summary>
        /// Backing table of the Laps grid, cleared and rebuilt on every refresh.
        /// </summary>
        private DataTable _carLapsTable;

        private DataGridView _carLapsGrid;

        /// <summary>
        /// Column objects are kept so the painting and formatting handlers can compare
        /// e.ColumnIndex against their Index.
        /// </summary>
        private DataGridViewTextBoxColumn _carLapsEnergyColumn;
        private DataGridViewTextBoxColumn _carLapsPosColumn;

        private DataGridViewTextBoxColumn _carPitsPosColumn;

        /// <summary>
        /// Backing table of the Pits grid; for a selected car its first row is a PitNumber 0 row
        /// carrying the starting compounds.
        /// </summary>
        private DataTable _carPitsTable;

        private DataGridView _carPitsGrid;

        private DataGridViewTextBoxColumn _carPitsDriverChangedColumn;
        private DataGridViewTextBoxColumn _carPitsTyreTimeColumn;
        private DataGridViewTextBoxColumn _carLapsInOutColumn;
        private DataGridViewTextBoxColumn _carLapsCompoundColumn;
        private DataGridViewTextBoxColumn _carPitsEnergyColumn;

        /// <summary>
        /// Backing table of the Stats grid, with four fixed rows keyed by condition name.
        /// </summary>
        private DataTable _carStatsTable;

        private DataGridView _carStatsGrid;

        /// <summary>
        /// Hosts the Laps, Pits and Stats pages; it is created inside BuildCarLapsGrid, so that
        /// method must run before the constructor adds it to Controls.
        /// </summary>
        private System.Windows.Forms.TabControl _carLapsTabs;

        /// <summary>
        /// Fixed per instance: returned as ControlID and appended to every ribbon item name.
        /// </summary>
        private readonly Guid _controlID = Guid.NewGuid();

        private string _sessionID = string.Empty;

        /// <summary>
        /// Trimmed car text from the ribbon; when empty, every refresh produces empty Laps and Pits
        /// tables and skips history queries.
        /// </summary>
        private string _carLapsSelected = string.Empty;

        /// <summary>
        /// These defaults are overwritten by ReadPluginConfig in the constructor. This one is the
        /// pit lane transit time, subtracted from each stop to derive tyre time and compared with
        /// it to spot drive-throughs.
        /// </summary>
        private double _pitlaneSeconds = 30.0;

        /// <summary>
        /// Outlier threshold passed to GetAverageLapTime.
        /// </summary>
        private double _lapTimeOutlierPercent = 105.0;

        /// <summary>
        /// Lap window passed to GetAverageConsumption.
        /// </summary>
        private int _consumptionAvgWindow = 15;

        /// <summary>
        /// Lap window passed to GetAverageLapTime.
        /// </summary>
        private int _lapTimeAvgWindow = 10;

        public CarDashboardWorksheetControl()
        {
            Dock = DockStyle.Fill;
            Name = "Car Dashboard";
            // Order matters: the config supplies the session ID that BindHistory needs, and
            // BuildCarLapsGrid creates _carLapsTabs before the next line adds it.
            ReadPluginConfig();
            BindHistory();
            BuildCarLapsGrid();
            Controls.Add(_carLapsTabs);
            BuildRibbonBar();
            // Both subscriptions are removed again in CloseWorksheet.
            PluginSettings.Changed += OnPluginSettingsChanged;
            PluginDataStore.HistoryChanged += OnHistoryChanged;
            // Reading Handle forces creation of the window handle, so IsHandleCreated is true from
            // here on and RefreshCarLapsTable can use BeginInvoke from other threads even before
            // the control is shown; GetType only discards the value.
            if (!IsHandleCreated) { 
                base.Handle.GetType();
            }
            AppendLog("Car Dashboard pronta. Imposta la car nel ribbon; i dati arrivano dalle schede Dashboard aperte.");
        }

        private void BindHistory()
        {
            // Called at construction and afterwards only when a settings change alters the session
            // ID.
            _history = PluginDataStore.GetHistory(_sessionID);
        }

        private void ReadPluginConfig()
        {
            // Copies every setting into fields, so refreshes use the same values until the next
            // Changed event.
            PluginConfig Config = PluginSettings.Current;
            _sessionID = Config.SessionID;
            _pitlaneSeconds = Config.PitlaneSeconds;
            _lapTimeOutlierPercent = Config.LapTimeOutlierPercent;
            _consumptionAvgWindow = Config.ConsumptionAvgWindow;
            _lapTimeAvgWindow = Config.LapTimeAvgWindow;
        }

        // Impostazioni salvate: si rileggono, si riaggancia la sessione se cambiata e si aggiornano le tabelle.
        private void OnPluginSettingsChanged()
        {
            try
            {
                // The old ID is kept so the history is rebound only on a real session change; the
                // tables are refreshed in any case because thresholds and windows may have
                // changed.
                string OldSessionID = _sessionID;
                ReadPluginConfig();
                if (_sessionID != OldSessionID)
                    BindHistory();
                RefreshCarLapsTable();
            }
            catch (System.Exception Ex)
            {
                AppendLog("ERRORE applicazione impostazioni plugin: " + Ex.Message);
            }
        }

        // Nuovi dati arrivati: aggiorna la tabella se riguardano la car mostrata.
        private void OnHistoryChanged(string SessionId, string Car)
        {
            // With no car selected there is nothing to redraw.
            if (string.IsNullOrEmpty(_carLapsSelected))
                return;
            // Ordinal, case-sensitive match against the trimmed configured session; a null
            // SessionId never matches, since the compared value is at least an empty string.
            if (!string.Equals(SessionId, (_sessionID ?? string.Empty).Trim(), StringComparison.Ordinal))
                return;
            // A null Car means the change is not tied to one car and always triggers a refresh;
            // otherwise only changes for the shown car do.
            if (Car != null && Car != _carLapsSelected)
                return;
            RefreshCarLapsTable();
        }

        private void BuildRibbonBar()
        {
            _ribbonBar = new RibbonBar
            {
                Text = "Car Dashboard"
            };
            LabelItem LiCarLaps = new LabelItem("lblCarCd")
            {
                Text = "Car:"
            };
            _txtCarLaps = new TextBoxItem("txtCarCd")
            {
                Text = _carLapsSelected,
                TextBoxWidth = 60
            };
            // Runs on every text change: trims the text, renames the tab, publishes the car as
            // PluginDataStore.ReferenceCar and rebuilds the tables, so partial names typed along
            // the way also trigger refreshes.
            _txtCarLaps.TextChanged += delegate
            {
                _carLapsSelected = (_txtCarLaps.Text ?? string.Empty).Trim();
                UpdateTabName();
                PluginDataStore.ReferenceCar = _carLapsSelected;
                RefreshCarLapsTable();
            };
            ButtonItem liLogCarDashboard = new ButtonItem("btnLogCd", "Log");
            liLogCarDashboard.Click += delegate
            {
                ShowLogForm();
            };
            _ribbonBar.Items.Add(LiCarLaps);
            _ribbonBar.Items.Add(_txtCarLaps);
            _ribbonBar.Items.Add(liLogCarDashboard);
            // Must come after the Items.Add calls, since only items already in the bar receive the
            // suffix.
            UniquifyItemNames(_ribbonBar);
        }

        private void UpdateTabName()
        {
            // Example: car "7" gives "7 Dash"; an empty selection restores "Car Dashboard".
            string TabName = string.IsNullOrEmpty(_carLapsSelected) ? "Car Dashboard" : (_carLapsSelected + " Dash");
            try
            {
                // The setter raises WorksheetNameChanged only when the name actually differs; a
                // failure is logged and the dock tab is still updated below.
                WorksheetName = TabName;
            }
            catch (System.Exception Ex)
            {
                AppendLog("ERRORE cambio nome worksheet: " + Ex.Message);
            }
            SetDockTabText(TabName);
        }

        // Titolo del tab docked: si risale ai parent fino al contenitore che tiene il DockContainerItem.
        private void SetDockTabText(string TabText)
        {
            try
            {
                Control Host = Parent;
                // Walks up the parent chain to the first control whose type exposes a non-public
                // instance field named myDockContainerItem; if none is found, or the field holds
                // no DockContainerItem, nothing changes.
                while (Host != null && Host.GetType().GetField("myDockContainerItem", BindingFlags.Instance | BindingFlags.NonPublic) == null)
                    Host = Host.Parent;
                if (Host == null)
                    return;
                FieldInfo Field = Host.GetType().GetField("myDockContainerItem", BindingFlags.Instance | BindingFlags.NonPublic);
                DockContainerItem DockItem = Field.GetValue(Host) as DockContainerItem;
                if (DockItem == null)
                    return;
                DockItem.Text = TabText;
                // Redraws the item so the new title appears at once.
                DockItem.Refresh();
            }
            catch (System.Exception Ex)
            {
                AppendLog("Titolo del tab non aggiornato: " + Ex.Message);
            }
        }

        // Nome univoco per istanza: niente collisioni tra più finestre plugin aperte.
        private void UniquifyItemNames(RibbonBar Bar)
        {
            // The "N" format gives the Guid as 32 hex digits without hyphens, so "lblCarCd"
            // becomes "lblCarCd_" followed by those digits.
            string Suffix = "_" + _controlID.ToString("N");
            foreach (BaseItem Item in Bar.Items)
                Item.Name += Suffix;
        }

        internal void ShowLogForm()
        {
            PluginLog.Show();
        }

        private void AppendLog(string Message)
        {
            // The prefix tells this worksheet's entries apart in the shared plugin log.
            PluginLog.Append("Car Dash: " + Message);
        }

        // Griglia condivisa dalle tre sottoschede Car: stile identico, tabella già cablata.
        private static DataGridView CreateCarTabGrid(object DataSource)
        {
            // AutoGenerateColumns is false, so only explicitly added columns appear; helper
            // columns such as _PosTrend, _IsDT and TyreLaps stay hidden but remain readable
            // through each row's DataBoundItem.
            DataGridView G = new DataGridView
            {
                Dock = DockStyle.Fill,
                DataSource = DataSource,
                AutoGenerateColumns = false,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                AllowUserToResizeRows = false,
                ReadOnly = true,
                SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                BackgroundColor = Color.White,
                BorderStyle = BorderStyle.None,
                CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
                RowHeadersVisible = false,
                GridColor = Color.FromArgb(220, 220, 220),
                EnableHeadersVisualStyles = false
            };
            // These header colors only take effect because EnableHeadersVisualStyles is false
            // above.
            G.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(45, 55, 72);
            G.ColumnHeadersDefaultCellStyle.ForeColor = Color.White;
            G.ColumnHeadersDefaultCellStyle.Font = new Font(G.Font, FontStyle.Bold);
            G.ColumnHeadersHeight = 28;
            G.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
            G.DefaultCellStyle.SelectionBackColor = Color.FromArgb(45, 55, 72);
            G.DefaultCellStyle.SelectionForeColor = Color.White;
            G.RowTemplate.Height = 26;
            return G;
        }

        // Sottoscheda Laps: i giri della car di riferimento (Last % come barra energia).
        private void BuildCarLapsGrid()
        {
            // Column order here is positional for Rows.Add in FillCarTables. _PosTrend feeds the
            // Pos painter, and TyreLaps is drawn inside the Mescole cell.
            _carLapsTable = new DataTable();
            _carLapsTable.Columns.Add("Position", typeof(int));
            _carLapsTable.Columns.Add("_PosTrend", typeof(string));
            _carLapsTable.Columns.Add("LapNumber", typeof(int));
            _carLapsTable.Columns.Add("StintLap", typeof(int));
            _carLapsTable.Columns.Add("LapTime", typeof(string));
            _carLapsTable.Columns.Add("Gap", typeof(string));
            _carLapsTable.Columns.Add("Elapsed", typeof(string));
            _carLapsTable.Columns.Add("DriverName", typeof(string));
            _carLapsTable.Columns.Add("InOut", typeof(string));
            _carLapsTable.Columns.Add("Flag", typeof(string));
            _carLapsTable.Columns.Add("Last", typeof(double));
            _carLapsTable.Columns.Add("Consumption", typeof(double));
            _carLapsTable.Columns.Add("Compounds", typeof(string));
            _carLapsTable.Columns.Add("TyreLaps", typeof(string));
            _carLapsGrid = CreateCarTabGrid(_carLapsTable);
            _carLapsPosColumn = new DataGridViewTextBoxColumn
            {
                DataPropertyName = "Position",
                HeaderText = "Pos",
                FillWeight = 25.0f
            };
            _carLapsGrid.Columns.Add(_carLapsPosColumn);
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn{DataPropertyName = "LapNumber", HeaderText = "Lap", FillWeight = 20.0f});
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "StintLap", HeaderText = "Stint Lap", FillWeight = 25.0f });
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "LapTime", HeaderText = "Lap Time", FillWeight = 35.0f });
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Gap", HeaderText = "Gap Leader", FillWeight = 35.0f });
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Elapsed", HeaderText = "Elapsed", FillWeight = 40.0f });
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "DriverName", HeaderText = "Pilota", FillWeight = 45.0f });
            _carLapsInOutColumn = new DataGridViewTextBoxColumn { DataPropertyName = "InOut", HeaderText = "In/Out", FillWeight = 25.0f };
            _carLapsGrid.Columns.Add(_carLapsInOutColumn);
            // The handlers compare only against stored column indexes, so the columns added after
            // subscribing are still handled correctly.
            _carLapsGrid.CellFormatting += CarLapsGrid_CellFormatting;
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Flag", HeaderText = "Bandiera", FillWeight = 25.0f });
            // The Last value is drawn as an energy bar by CarLapsGrid_CellPainting instead of as
            // text.
            _carLapsEnergyColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Last", HeaderText = "Last %", FillWeight = 60.0f };
            _carLapsGrid.Columns.Add(_carLapsEnergyColumn);
            _carLapsGrid.CellPainting += CarLapsGrid_CellPainting;
            _carLapsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Consumption", HeaderText = "Consumo", FillWeight = 30.0f, DefaultCellStyle = new DataGridViewCellStyle { Format = "F2" } });
            _carLapsCompoundColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Compounds", HeaderText = "Mescole", FillWeight = 45.0f };
            _carLapsGrid.Columns.Add(_carLapsCompoundColumn);

            // Sottoscheda Pits: i pit della car, stessa griglia della vista Race Pits.
            _carPitsTable = new DataTable();
            // Positional order again matters for Rows.Add; _IsDT is a hidden flag read by the
            // Gomme painter, and DriverChanged is a bool so it can be drawn as an icon.
            _carPitsTable.Columns.Add("PitNumber", typeof(int));
            _carPitsTable.Columns.Add("Position", typeof(int));
            _carPitsTable.Columns.Add("_PosTrend", typeof(string));
            _carPitsTable.Columns.Add("LapNumber", typeof(int));
            _carPitsTable.Columns.Add("StintLap", typeof(int));
            _carPitsTable.Columns.Add("PitTime", typeof(double));
            _carPitsTable.Columns.Add("PitInTime", typeof(string));
            _carPitsTable.Columns.Add("PitOutTime", typeof(string));
            _carPitsTable.Columns.Add("EnergyAtOut", typeof(double));
            _carPitsTable.Columns.Add("RefillTime", typeof(double));
            _carPitsTable.Columns.Add("DriverChanged", typeof(bool));
            _carPitsTable.Columns.Add("TyreTime", typeof(double));
            _carPitsTable.Columns.Add("_IsDT", typeof(bool));
            _carPitsTable.Columns.Add("Compounds", typeof(string));
            _carPitsGrid = CreateCarTabGrid(_carPitsTable);
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn
            {
                DataPropertyName = "PitNumber",
                HeaderText = "Pit #",
                FillWeight = 20.0f
            });
            _carPitsPosColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Position", HeaderText = "Pos", FillWeight = 25.0f };
            _carPitsGrid.Columns.Add(_carPitsPosColumn);
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "LapNumber", HeaderText = "Lap", FillWeight = 20.0f });
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "StintLap", HeaderText = "Stint Lap", FillWeight = 25.0f });
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "PitTime", HeaderText = "Pit Time (s)", FillWeight = 30.0f, DefaultCellStyle = new DataGridViewCellStyle { Format = "F1" } });
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "PitInTime", HeaderText = "Pit In Time", FillWeight = 35.0f });
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "PitOutTime", HeaderText = "Pit Out Time", FillWeight = 35.0f });
            _carPitsEnergyColumn = new DataGridViewTextBoxColumn { DataPropertyName = "EnergyAtOut", HeaderText = "% Energy @ Out", FillWeight = 40.0f, DefaultCellStyle = new DataGridViewCellStyle { Format = "F2" } };
            _carPitsGrid.Columns.Add(_carPitsEnergyColumn);
            _carPitsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "RefillTime", HeaderText = "Refill Time", FillWeight = 35.0f, DefaultCellStyle = new DataGridViewCellStyle { Format = "F1" } });
            _carPitsDriverChangedColumn = new DataGridViewTextBoxColumn { DataPropertyName = "DriverChanged", HeaderText = "Drv Ch", FillWeight = 30.0f };
            _carPitsGrid.Columns.Add(_carPitsDriverChangedColumn);
            _carPitsTyreTimeColumn = new DataGridViewTextBoxColumn { DataPropertyName = "TyreTime", HeaderText = "Gomme", FillWeight = 60.0f, DefaultCellStyle = new DataGridViewCellStyle { Format = "F1", Padding = new System.Windows.Forms.Padding(26, 1, 1, 1) } };
            _carPitsGrid.Columns.Add(_carPitsTyreTimeColumn);
            _carPitsGrid.CellPainting += CarPitsGrid_CellPainting;
            _carPitsGrid.CellFormatting += CarPitsGrid_CellFormatting;
            TabPage tabLaps = new TabPage("Laps");
            tabLaps.Controls.Add(_carLapsGrid);
            TabPage tabPits = new TabPage("Pits");
            tabPits.Controls.Add(_carPitsGrid);

            // Sottoscheda Stats: consumo medio, Lap Time medio e Pit Penalty per condizione.
            _carStatsTable = new DataTable();
            // Condition is the primary key so FillCarTables can locate a row with Rows.Find; the
            // four rows are created once and later refreshes only overwrite their cells.
            _carStatsTable.Columns.Add("Condition", typeof(string));
            _carStatsTable.Columns.Add("Consumption", typeof(double));
            _carStatsTable.Columns.Add("LapTime", typeof(string));
            _carStatsTable.Columns.Add("PitPenalty", typeof(double));
            _carStatsTable.PrimaryKey = new DataColumn[1] { _carStatsTable.Columns["Condition"] };
            // Rows appear in the order GREEN, FCY, VSC, SC, all starting with empty values.
            foreach (string S in new string[4] { "GREEN", "FCY", "VSC", "SC" })
                _carStatsTable.Rows.Add(S, DBNull.Value, DBNull.Value, DBNull.Value);
            _carStatsGrid = CreateCarTabGrid(_carStatsTable);
            _carStatsGrid.Columns.Add(new DataGridViewTextBoxColumn
            {
                DataPropertyName = "Condition",
                HeaderText = "",
                FillWeight = 25.0f
            });
            _carStatsGrid.Columns.Add(new DataGridViewTextBoxColumn
            {
                DataPropertyName = "Consumption",
                HeaderText = "Consumo",
                FillWeight = 35.0f,
                DefaultCellStyle = new DataGridViewCellStyle { Format = "F2" }
            });
            _carStatsGrid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "LapTime", HeaderText = "Lap Time", FillWeight = 35.0f });
            _carStatsGrid.Columns.Add(new DataGridViewTextBoxColumn
            {
                DataPropertyName = "PitPenalty",
                HeaderText = "Pit Penalty",
                FillWeight = 35.0f,
                DefaultCellStyle = new DataGridViewCellStyle { Format = "F3" }
            });
            TabPage tabStats = new TabPage("Stats");
            tabStats.Controls.Add(_carStatsGrid);
            _carLapsTabs = new System.Windows.Forms.TabControl
            {
                Dock = DockStyle.Fill
            };
            _carLapsTabs.TabPages.Add(tabLaps);
            _carLapsTabs.TabPages.Add(tabPits);
            _carLapsTabs.TabPages.Add(tabStats);
        }

        private static void ScrollGridToBottom(DataGridView Grid)
        {
            try
            {
                // Shows the last row so the newest lap or pit is visible; an empty grid is skipped
                // and any scrolling failure is ignored so it cannot abort a refresh.
                if (Grid.Rows.Count > 0)
                    Grid.FirstDisplayedScrollingRowIndex = Grid.Rows.Count - 1;
            }
            catch { }
        }

        // Raccoglie giri, pit, medie e mescole della car di riferimento e riempie le tabelle sul thread UI.
        private void RefreshCarLapsTable()
        {
            // Local copy of the selection so every query and the fill below use the same car even
            // if the text box changes meanwhile.
            string Car = _carLapsSelected;
            // With no car this is 0; the same liveLap is passed to each history query below.
            int liveLap = string.IsNullOrEmpty(Car) ? 0 : _history.GetCurrentLap(Car);
            // An empty car yields empty lists without touching the history.
            List<(int LapNumber, double LapTime, double? Elapsed, bool In, bool Out, bool FCY, bool VSC, bool SC, double? Consumption, double? LastPercent, string DriverName, double? GapLeader, int? StintLap, int? Extra, int? Position)> Laps = string.IsNullOrEmpty(Car)
                ? new List<(int LapNumber, double LapTime, double? Elapsed, bool In, bool Out, bool FCY, bool VSC, bool SC, double? Consumption, double? LastPercent, string DriverName, double? GapLeader, int? StintLap, int? Extra, int? Position)>()
                : _history.GetCarLaps(Car, liveLap);
            List<(int PitNumber, int Lap, double? PitStop, double PitIn, double PitOut, double PitTime, double? EnergyAtOut, int? StintLap, int? Pos, bool? DriverChanged)> Pits = string.IsNullOrEmpty(Car)
                ? new List<(int PitNumber, int Lap, double? PitStop, double PitIn, double PitOut, double PitTime, double? EnergyAtOut, int? StintLap, int? Pos, bool? DriverChanged)>()
                : _history.GetCarPits(Car, liveLap);
            double? avg = string.IsNullOrEmpty(Car) ? ((double?)null) : _history.GetAverageLapTime(Car, _lapTimeOutlierPercent, liveLap, _lapTimeAvgWindow);
            double? avgConsumption = string.IsNullOrEmpty(Car) ? ((double?)null) : _history.GetAverageConsumption(Car, liveLap, _consumptionAvgWindow);
            bool pitPenaltyIsFallback;
            // Called even when the car is empty; the fallback flag is logged only after the tables
            // are filled.
            double? pitPenalty = PitPenaltyCalculator.Compute(_history, Car, out pitPenaltyIsFallback);
            Dictionary<int, string> compounds = new Dictionary<int, string>();
            if (!string.IsNullOrEmpty(Car))
            {
                // Key 0 holds the starting compounds and the other keys are pit numbers; a null
                // tyre array becomes four "Missing" entries via CompoundsText.
                compounds[0] = CompoundsText(_history.GetTyres(Car, 0));
                foreach (var Pit in Pits)
                    compounds[Pit.PitNumber] = CompoundsText(_history.GetTyres(Car, Pit.PitNumber));
            }
            // Per-lap (In, Out) tyre strings keyed by lap number.
            Dictionary<int, (string, string)> lapTyres = string.IsNullOrEmpty(Car) ? new Dictionary<int, (string In, string Out)>() : _history.GetLapTyres(Car, liveLap);
            try
            {
                // All history reads above run on the calling thread and only the table fill runs
                // on the UI thread. BeginInvoke queues the fill without waiting, so this method
                // can return before the tables change; without a handle the fill runs directly.
                if (IsHandleCreated && InvokeRequired)
                {
                    BeginInvoke(new Action(() => FillCarTables(Car, Laps, Pits, lapTyres, avgConsumption, avg, pitPenalty, pitPenaltyIsFallback, compounds)));
                    return;
                }
                FillCarTables(Car, Laps, Pits, lapTyres, avgConsumption, avg, pitPenalty, pitPenaltyIsFallback, compounds);
            }
            catch (System.Exception Ex)
            {
                AppendLog("ERRORE Invoke tabella Car Laps: " + Ex.Message);
            }
        }

        private void FillCarTables(string Car,
            List<(int LapNumber, double LapTime, double? Elapsed, bool In, bool Out, bool FCY, bool VSC, bool SC, double? Consumption, double? LastPercent, string DriverName, double? GapLeader, int? StintLap, int? Extra, int? Position)> Laps,
            List<(int PitNumber, int Lap, double? PitStop, double PitIn, double PitOut, double PitTime, double? EnergyAtOut, int? StintLap, int? Pos, bool? DriverChanged)> Pits,
            Dictionary<int, (string, string)> lapTyres,
            double? AverageConsumption, double? LapTimeAverage, double? PitPenalty, bool PitPenaltyIsFallback,
            Dictionary<int, string> Compounds)
        {
            try
            {
                // Full rebuild: every refresh starts from an empty table.
                _carLapsTable.Rows.Clear();
                // Trend chain for the Laps rows, restarted on every refresh so the first lap shows
                // "first".
                int? LivePrev = null;
                foreach (var Lap in Laps)
                {
                    // A lap that is both in and out shows "In/Out", which the formatter colours
                    // like "In".
                    string InOut = ((Lap.In && Lap.Out) ? "In/Out"
                        : (Lap.In ? "In"
                        : (Lap.Out ? "Out" : string.Empty)));
                    // When several flags are set, SC wins over FCY, and FCY over VSC.
                    string CarLapFlag = (Lap.SC ? "SC"
                        : (Lap.FCY ? "FCY"
                        : (Lap.VSC ? "VSC" : string.Empty)));
                    string ElapsedText = (Lap.Elapsed.HasValue ? ReportWorksheetControl.FormatSession(Lap.Elapsed.Value)
                        : string.Empty);
                    object ConsumptionObj = Lap.Consumption.HasValue ? ((object)Lap.Consumption.Value)
                        : DBNull.Value;
                    object LastObj = Lap.LastPercent.HasValue ? ((object)Lap.LastPercent.Value)
                        : DBNull.Value;
                    // The invariant culture keeps "." as separator, for example 12.3456 becomes
                    // "12.346".
                    string GapStr = Lap.GapLeader.HasValue ? Lap.GapLeader.Value.ToString("F3", CultureInfo.InvariantCulture) : string.Empty;
                    object stintLapObj = Lap.StintLap.HasValue ? ((object)Lap.StintLap.Value) : DBNull.Value;
                    int? LiveNow = Lap.Position;
                    // Advances LivePrev so the next lap compares against the last known position.
                    string LiveTr = ComputeLiveTrend(LiveNow, ref LivePrev);
                    object liveTrendObj = (LiveTr == null) ? ((object)DBNull.Value) : LiveTr;
                    object liveLapObj = LiveNow.HasValue ? ((object)LiveNow.Value) : DBNull.Value;
                    (string In, string Out) tyreSets;
                    // A lap missing from lapTyres leaves tyreSets as (null, null), so both tyre
                    // cells become DBNull.
                    lapTyres.TryGetValue(Lap.LapNumber, out tyreSets);
                    // Values follow the column order of BuildCarLapsGrid; tyreSets.In lands in
                    // Compounds and tyreSets.Out in TyreLaps.
                    _carLapsTable.Rows.Add(liveLapObj, liveTrendObj, Lap.LapNumber, stintLapObj,
                        ReportWorksheetControl.FormatLapTimeText(Lap.LapTime), GapStr, ElapsedText, Lap.DriverName,
                        InOut, CarLapFlag, LastObj, ConsumptionObj,
                        (object)tyreSets.In ?? DBNull.Value, (object)tyreSets.Out ?? DBNull.Value);
                }

                ScrollGridToBottom(_carLapsGrid);
                _carPitsTable.Rows.Clear();
                // Baseline row with PitNumber 0 and _IsDT false; Compounds[0] exists exactly when
                // Car is non-empty, matching this guard.
                if (!string.IsNullOrEmpty(Car))
                    _carPitsTable.Rows.Add(0, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value,
                        DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, false,
                        (object)Compounds[0] ?? DBNull.Value);
                // Separate trend chain for pit positions, independent from the Laps chain.
                int? PitPosPrev = null;
                foreach (var Pit in Pits)
                {
                    double PS = Pit.PitTime;
                    double? Refill = _history.GetPitRefillDiff(Car, Pit.PitNumber);
                    double? RefillTime = (Refill.HasValue ? new double?(ReportWorksheetControl.PitTime(Refill.Value)) : null);
                    // Tyre time is what remains after pit lane and refill: PitTime 45,
                    // _pitlaneSeconds 30 and RefillTime 10 give 5; a negative result is clamped to
                    // 0, and with no refill data it stays empty.
                    double? TyreTime = (RefillTime.HasValue ? new double?(Math.Max(0.0, PS - _pitlaneSeconds - RefillTime.Value)) : null);
                    // A stop shorter than the pit lane time (for example 25 s against 30) or a
                    // negative refill difference counts as a drive-through; refill and tyre times
                    // are then forced to 0 and the flag is stored for the painter.
                    bool IsDT = PS < _pitlaneSeconds || (Refill.HasValue && Refill.Value < 0.0);
                    if (IsDT)
                    {
                        RefillTime = 0.0;
                        TyreTime = 0.0;
                    }
                    object RefillObj = RefillTime.HasValue ? ((object)RefillTime.Value) : DBNull.Value;
                    object TyreTimeObj = TyreTime.HasValue ? ((object)TyreTime.Value) : DBNull.Value;
                    // Values from 99.5 up are shown as 100, so 99.7 becomes 100 while 99.4 stays
                    // 99.4.
                    object EnergyNorm = Pit.EnergyAtOut.HasValue ? ((object)((Pit.EnergyAtOut.Value >= 99.5) ? 100.0 : Pit.EnergyAtOut.Value))
                        : DBNull.Value;
                    object StintLapObj = Pit.StintLap.HasValue ? ((object)Pit.StintLap.Value)
                        : DBNull.Value;
                    object DriverChangedObj = Pit.DriverChanged.HasValue ? ((object)Pit.DriverChanged.Value)
                        : DBNull.Value;
                    int? Pos = Pit.Pos;
                    string PosTr = ComputeLiveTrend(Pos, ref PitPosPrev);
                    object PosTrObj = (PosTr == null) ? ((object)DBNull.Value) : PosTr;
                    object PosObj = Pos.HasValue ? ((object)Pos.Value) : DBNull.Value;
                    // Values follow the Pits column order; Compounds gets the string for this pit
                    // number, or DBNull if there is none.
                    _carPitsTable.Rows.Add(Pit.PitNumber, PosObj, PosTrObj, Pit.Lap, StintLapObj, PS,
                        ReportWorksheetControl.FormatSession(Pit.PitIn),
                        ReportWorksheetControl.FormatSession(Pit.PitOut), EnergyNorm, RefillObj, DriverChangedObj,
                        TyreTimeObj, IsDT, (object)((Compounds.TryGetValue(Pit.PitNumber, out var PitCompounds) && (PitCompounds != null)) ? PitCompounds : DBNull.Value));
                }

                ScrollGridToBottom(_carPitsGrid);
                // Only the GREEN row is written here; the FCY, VSC and SC rows keep the values
                // they were created with.
                DataRow Row = _carStatsTable.Rows.Find("GREEN");
                if (Row != null)
                {
                    Row["Consumption"] = AverageConsumption.HasValue ? ((object)AverageConsumption.Value)
                        : DBNull.Value;
                    Row["LapTime"] = (LapTimeAverage.HasValue ? ((object)ReportWorksheetControl.FormatLapTimeText(LapTimeAverage.Value))
                        : DBNull.Value);
                    Row["PitPenalty"] = PitPenalty.HasValue ? ((object)PitPenalty.Value) : DBNull.Value;
                }
                // Logged once per refresh whenever the calculator fell back.
                if (PitPenaltyIsFallback)
                    AppendLog("Pit Penalty di " + Car + ": media di altre macchine (dati insufficienti per questa).");
            }
            catch (System.Exception Ex)
            {
                AppendLog("ERRORE aggiornamento tabella Car Laps: " + Ex.Message);
            }
        }

        // Freccia tra due valori consecutivi (Pos): "up" salito, "down" sceso, "same" uguale,
        // "first" il primo elemento (niente freccia), null dato mancante. `previous` ritorna il nuovo
        // riferimento, così la catena prosegue anche dopo un buco di dati.
        private static string ComputeLiveTrend(int? current, ref int? previous)
        {
            // Example: positions 5, null, 3, 3, 4 give "first", null, "up", "same", "down"; the
            // null leaves previous at 5, so the 3 is compared with 5, and a lower number counts as
            // "up".
            string Result;
            if (!current.HasValue)
                Result = null;
            else if (!previous.HasValue)
                Result = "first";
            else if (current.Value == previous.Value)
                Result = "same";
            else if (current.Value < previous.Value)
                Result = "up";
            else
                Result = "down";
            // Only a known position replaces the reference.
            if (current.HasValue)
                previous = current;
            return Result;
        }

        // Celle Pos, Mescole e Last % della sottoscheda Laps: disegno personalizzato.
        private void CarLapsGrid_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            try
            {
                // Header cells keep the default painting.
                if (e.RowIndex < 0) return;
                if (e.ColumnIndex == _carLapsPosColumn.Index)
                {
                    // Background, border and selection are painted first, then the custom content;
                    // Handled suppresses the default text.
                    e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
                    bool IsSelected = (e.State & DataGridViewElementStates.Selected) != 0;
                    string PosTrend2 = null;
                    // The trend comes from the hidden _PosTrend column of the bound row, not from
                    // the cell value.
                    if (_carLapsGrid.Rows[e.RowIndex].DataBoundItem is DataRowView Drv2)
                        PosTrend2 = Drv2.Row["_PosTrend"] as string;
                    // A DBNull cell becomes a null position for the drawer.
                    int? Pos2 = (e.Value is int P2 ? new int?(P2) : ((int?)null));
                    ReportWorksheetControl.DrawPositionTrend(e.Graphics, e.CellBounds, PosTrend2, Pos2,
                        _carLapsGrid.Font, IsSelected ? Color.White : Color.Black);
                    e.Handled = true;
                }
                else if (e.ColumnIndex == _carLapsCompoundColumn.Index)
                {
                    e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
                    bool Selected = (e.State & DataGridViewElementStates.Selected) != 0;
                    string Compounds = e.Value as string;
                    if (Compounds != null)
                        ReportWorksheetControl.DrawCompounds(e.Graphics, e.CellBounds, Compounds, Selected);
                    // The Out tyre string from the hidden TyreLaps column is drawn in the same
                    // cell after the compounds.
                    string LapSets = null;
                    if (_carLapsGrid.Rows[e.RowIndex].DataBoundItem is DataRowView RowView)
                        LapSets = RowView.Row["TyreLaps"] as string;
                    if (LapSets != null)
                        ReportWorksheetControl.DrawTyreLaps(e.Graphics, e.CellBounds, LapSets, _carLapsGrid.Font, Selected);
                    e.Handled = true;
                }
                else
                {
                    // Columns other than Pos, Mescole and Last % keep the default painting.
                    if (e.ColumnIndex != _carLapsEnergyColumn.Index)
                        return;
                    e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
                    // DBNull gives a null percent, which is passed on to DrawEnergyBar as such.
                    double? percent = (e.Value is double d
                        ? ((double?)d)
                        : ((double?)null));
                    ReportWorksheetControl.DrawEnergyBar(e.Graphics, e.CellBounds, percent, false, _carLapsGrid.Font);
                    e.Handled = true;
                }
            }
            catch { }
        }

        // Cella In/Out delle Laps: rossa per i giri In, blu per gli Out.
        private void CarLapsGrid_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            string InOut;
            try
            {
                // Example: "In" and "In/Out" both start with "In" and turn red, "Out" turns blue;
                // empty strings keep the default style.
                if (e.RowIndex >= 0 && e.ColumnIndex == _carLapsInOutColumn.Index && ((InOut = e.Value as string) != null) && InOut.Length != 0)
                {
                    Color CarLapInOutColor = (InOut.StartsWith("In", StringComparison.Ordinal) ? Color.FromArgb(220, 38, 38) : Color.FromArgb(37, 99, 235));
                    e.CellStyle.BackColor = CarLapInOutColor;
                    e.CellStyle.ForeColor = Color.White;
                    e.CellStyle.SelectionBackColor = CarLapInOutColor;
                    e.CellStyle.SelectionForeColor = Color.White;
                }
            }
            catch { }
        }

        // Cella % Energy @ Out della sottoscheda Pits: colori condivisi con il reportone.
        private void CarPitsGrid_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            try
            {
                if (e.RowIndex < 0 || e.ColumnIndex != _carPitsEnergyColumn.Index) return;
                // DBNull cells for pits without energy data keep the default style.
                if (!(e.Value is double d)) return;
                ReportWorksheetControl.ApplyPercentColorStyle(e.CellStyle, d);
            }
            catch { }
        }

        private void CarPitsGrid_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            try
            {
                // Header cells keep the default painting.
                if (e.RowIndex >= 0)
                {
                    if (e.ColumnIndex == _carPitsDriverChangedColumn.Index)
                    {
                        e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
                        // With DBNull only the background is painted and no icon is drawn.
                        if (e.Value is bool DriverChanged)
                            ReportWorksheetControl.DrawDriverChangeIcon(e.Graphics, e.CellBounds, DriverChanged,
                                (e.State & DataGridViewElementStates.Selected) != 0);
                        e.Handled = true;
                        return;
                    }
                    if (e.ColumnIndex == _carPitsPosColumn.Index)
                    {
                        e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
                        bool IsSelected = (e.State & DataGridViewElementStates.Selected) != 0;
                        string PosTrend = null;
                        if (_carPitsGrid.Rows[e.RowIndex].DataBoundItem is DataRowView Drv)
                            PosTrend = Drv.Row["_PosTrend"] as string;
                        int? Pos = (e.Value is int P ? ((int?)P) : ((int?)null));
                        ReportWorksheetControl.DrawPositionTrend(e.Graphics, e.CellBounds, PosTrend, Pos,
                            _carPitsGrid.Font, IsSelected ? Color.White : Color.Black);
                        e.Handled = true;
                        return;
                    }

                    // All other Pits columns keep the default painting.
                    if (e.ColumnIndex != _carPitsTyreTimeColumn.Index) return;
                    bool IsDT1 = false;
                    string PitCompounds = null;
                    if (_carPitsGrid.Rows[e.RowIndex].DataBoundItem is DataRowView Drv1)
                    {
                        // Guarded because the cast would fail on DBNull.
                        if (Drv1.Row["_IsDT"] != DBNull.Value)
                            IsDT1 = (bool)Drv1.Row["_IsDT"];
                        PitCompounds = (Drv1.Row["Compounds"] as string);
                    }
                    ReportWorksheetControl.PaintTyreTimeCell(e, IsDT1, _carPitsGrid.Font);
                    // Compounds are drawn in a 26-pixel strip ending 2 pixels inside the right
                    // edge, after PaintTyreTimeCell has painted the cell.
                    if (PitCompounds != null)
                        ReportWorksheetControl.DrawCompounds(e.Graphics,
                            new Rectangle(e.CellBounds.Right - 28, e.CellBounds.Top, 26, e.CellBounds.Height), PitCompounds,
                            (e.State & DataGridViewElementStates.Selected) != 0);
                }
            }
            catch { }
        }

        // Mescole di uno stint/pit: nomi separati da "|" per la cella Compounds.
        private static string CompoundsText(int[] Codes)
        {
            // Null codes give four "Missing" entries; a code for which NameOf returns null leaves
            // an empty segment between separators.
            if (Codes == null)
                return "Missing|Missing|Missing|Missing";
            return string.Join("|", Array.ConvertAll(Codes, C => TyreApiClient.NameOf(C) ?? string.Empty));
        }

        // Interfaccia IWorksheetControlInternal
        public bool CanBeSavedInLayout => true;

        public Guid ControlID => _controlID;

        public bool IsAddedToProject { get; set; }

        public bool RenameAllowed => true;

        public Control WorksheetControl => this;

        public Icon WorksheetIcon => null;

        /// <summary>
        /// Backed by the control's Name, which the constructor sets to "Car Dashboard".
        /// </summary>
        public string WorksheetName
        {
            get { return base.Name; }
            set
            {
                if (value != base.Name)
                {
                    base.Name = value;
                    this.WorksheetNameChanged?.Invoke(this, value);
                }
            }
        }

        public event AddNewWorksheetEventHandler AddNewWorksheet;

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

        public event WorksheetNameChangedEventHandler WorksheetNameChanged;

        /// <summary>
        /// Detaches the event handlers from the constructor, so this instance stops receiving
        /// settings and history notifications; returning true accepts the close.
        /// </summary>
        public bool CloseWorksheet()
        {
            PluginSettings.Changed -= OnPluginSettingsChanged;
            PluginDataStore.HistoryChanged -= OnHistoryChanged;
            return true;
        }

        public HHRibbonBar[] GetRibbonBars()
        {
            // This worksheet supplies no HHRibbonBar; its only bar comes from GetRibbonBar.
            return null;
        }

        public RibbonBar[] GetRibbonBar()
        {
            // Always the same single bar built in the constructor.
            return new RibbonBar[1] { _ribbonBar };
        }

        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        public void LoadFromXML(XmlElement parentXMLElement)
        {
            // Reads the CarLapsSelected child; if several exist the last wins, and if none exists
            // the current selection is kept.
            foreach (XmlElement child in parentXMLElement.ChildNodes)
            {
                if (child.Name == "CarLapsSelected")
                    _carLapsSelected = child.InnerText;
            }

            // Repeats the steps of the text box handler: show the car, rename the tab, publish the
            // reference car and refresh.
            if (_txtCarLaps != null)
                _txtCarLaps.Text = _carLapsSelected;
            UpdateTabName();
            PluginDataStore.ReferenceCar = _carLapsSelected;
            RefreshCarLapsTable();
        }

        public void SaveToXML(XmlElement parentXMLElement)
        {
            // Writes a single CarLapsSelected element, saving a null selection as an empty string,
            // which LoadFromXML reads back as no car.
            XmlElement xmlElement = parentXMLElement.OwnerDocument.CreateElement("CarLapsSelected");
            xmlElement.InnerText = (_carLapsSelected ?? string.Empty);
            parentXMLElement.AppendChild(xmlElement);
        }
    }
}
