/*
 * Displays a live per-car dashboard grid for cars of a single class and can export lap energy and
 * pit data to an Excel workbook on a timer. ReceiveUIUpdateMessage dispatches each incoming
 * message by type to a handler. The handlers change grid rows through GridApply, which marshals
 * onto the UI thread, and they start background HTTP sample fetches whose results go into the
 * shared ReportHistory. Each background task captures _epoch and drops its result if a reset or
 * session change has bumped it since. While export is on, values also queue in _pendingLaps and
 * _pendingPits, and WriterLoopAsync drains them through FlushNow under _flushLock. Session status
 * messages also drive a restart and session-name check that can ask the user to apply new Season,
 * Event and Session IDs to the plugin settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using DevComponents.DotNetBar;
using BrivoVik.CalvaLor.Models;
using BrivoVik.WinFormsControls.Workbook;

namespace BrivoVik.CalvaLor
{
	/// <summary>
	/// Implements the host's worksheet and UI-update interfaces. The host calls
	/// ReceiveUIUpdateMessage and PaintControl; RunsInUIThread reports true.
	/// </summary>
	public class ReportWorksheetControl : UserControl, IWorksheetControlInternal, IWorksheetControl, IUIUpdateControl
	{
		/// <summary>
		/// One static client is shared by every instance. Each request made through it first passes
		/// the per-instance _httpGate.
		/// </summary>
		private static readonly HttpClient _httpClient = new HttpClient();

		/// <summary>
		/// A car is registered only when its category string, trimmed and compared
		/// case-insensitively, equals this value. Messages for unregistered cars are ignored by
		/// every handler.
		/// </summary>
		private const string TargetClass = "HYPERCAR";
		/// <summary>
		/// Placeholder sent to the Excel writer and to BuildSnapshot when a lap's Last or a pit's
		/// Min or Max is unknown.
		/// </summary>
		private const double MissingValue = -99.0;
		/// <summary>
		/// Pause between two checks of _dirty in WriterLoopAsync, so the workbook is written at
		/// most once per interval.
		/// </summary>
		private const int FlushIntervalMs = 2000;

		/// <summary>
		/// Four-slot value that DrawCompounds renders as four silver crosses. UpdateGridTyres uses
		/// it when the history holds no tyre set for the current pit.
		/// </summary>
		internal const string MissingPitCompounds = "Missing|Missing|Missing|Missing";
		private const bool ShowTyreChangeEstimate = false;

		/// <summary>
		/// Side of the square coordinate box that SvgPathIcon.Build receives together with the path
		/// strings below, so the helmet scales to the cell rectangle.
		/// </summary>
		private const float HelmetViewBox = 335.841f;
		private const string HelmetShellPath = "M331.947,226.808l-1.932-5.573c-1.31-3.778-2.823-7.482-4.532-11.097L306.735,170.5l-25.861-54.679c-1.656-3.501-3.447-6.939-5.387-10.291c-0.69-1.193-1.312-2.233-1.653-2.718c-25.83-36.785-75.364-58.221-137.009-59.039c-0.608-0.009-1.205-0.013-1.811-0.013c-73.817,0-134.382,59.207-135.009,131.982c-0.364,42.22,19.624,82.54,53.467,107.858c7.311,5.469,16.443,8.48,25.715,8.48h223.812c13.745,0,26.062-9.207,29.952-22.39C337.12,255.559,336.773,240.731,331.947,226.808z M320.481,266.012c-2.271,7.695-9.46,13.069-17.483,13.069H79.187c-6.483,0-12.85-2.092-17.928-5.891c-30.543-22.85-48.583-59.237-48.254-97.337C13.57,110.186,68.303,56.76,135.014,56.76c0.548,0,1.088,0.004,1.638,0.011c59.62,0.791,106.684,21.727,129.163,57.449c0.053,0.096,0.116,0.209,0.174,0.314h-90.214c-11.436,0-20.74,9.309-20.74,20.75c0,24.843,9.675,48.199,27.242,65.765c17.559,17.57,40.916,27.246,65.768,27.246h70.66l0.96,2.771C323.597,242.411,323.88,254.495,320.481,266.012z M173.498,127.877l39.437,79.33c-7.852-3.842-15.105-8.985-21.465-15.35c-15.112-15.111-23.436-35.203-23.436-56.573C168.034,131.804,170.338,128.854,173.498,127.877z";
		private const string HelmetVentPath = "M128.605,135.536c-11.854,0-21.499,9.645-21.499,21.499s9.645,21.499,21.499,21.499c11.855,0,21.5-9.645,21.5-21.499S140.46,135.536,128.605,135.536z M128.605,165.534c-4.687,0-8.499-3.813-8.499-8.499s3.813-8.499,8.499-8.499s8.5,3.813,8.5,8.499S133.292,165.534,128.605,165.534z";
		private const string HelmetVisorGapPath = "M187.8,127.5L272.9,127.9L314.2,215.3L230.5,213.4Z";

		/// <summary>
		/// Per-instance identity. It is returned as ControlID and is also the suffix that keeps
		/// ribbon item names distinct.
		/// </summary>
		private readonly Guid _controlID = Guid.NewGuid();
		/// <summary>
		/// Key for both the shared history and the sample requests. The constructor overwrites this
		/// default through ReadPluginConfig before the value is used.
		/// </summary>
		private string _sessionID = "236";
		private string _excelPath = string.Empty;
		/// <summary>
		/// Sheet names edited from the ribbon and saved in the layout XML. StartReport rejects them
		/// when they are equal or invalid.
		/// </summary>
		private string _sheetName = "Energy";
		private string _pitSheetName = "Pit";

		/// <summary>
		/// _sync guards the collections and pending queues below, which the UI thread and pool
		/// threads share. _flushLock serializes FlushNow between the writer loop and the
		/// synchronous flushes in StartReport and StopReport.
		/// </summary>
		private readonly object _sync = new object();
		private readonly object _flushLock = new object();
		private readonly HashSet<string> _knownCars = new HashSet<string>();
		/// <summary>
		/// Per car, the first lap not yet scheduled for download. HandleLapMessage fetches every
		/// lap from here up to the reported lap, so laps whose messages were missed are still
		/// fetched.
		/// </summary>
		private readonly Dictionary<string, int> _nextLap = new Dictionary<string, int>();
		/// <summary>
		/// Out-lap number of the latest pit exit per car. It tells HandleLapMessage when to clear
		/// OUT and whether the car has pitted at all.
		/// </summary>
		private readonly Dictionary<string, int> _pitOutLap = new Dictionary<string, int>();
		private readonly SamplesEnergyCalculator _calculator = new SamplesEnergyCalculator();
		/// <summary>
		/// Pit-in session time keyed by the lap the car left. Pit-out time is keyed by the out-lap
		/// in the next dictionary. ComputeLapEnergy hands both to the calculator and forces the pit
		/// flags when an entry exists.
		/// </summary>
		private readonly Dictionary<(string car, int lap), double> _pitInByLap = new Dictionary<(string car, int lap), double>();
		private readonly Dictionary<(string car, int outLap), double> _pitOutByOutLap = new Dictionary<(string car, int outLap), double>();
		/// <summary>
		/// Laps whose energy was computed with the lap timing known. Later requests for these laps
		/// are answered from the history instead of being downloaded again.
		/// </summary>
		private readonly HashSet<(string car, int lap)> _finalLaps = new HashSet<(string car, int lap)>();
		/// <summary>
		/// Coalesces tyre downloads per car: a request that arrives while a download is running
		/// only sets the "again" flag, and the running loop then repeats once.
		/// </summary>
		private readonly HashSet<string> _tyreFetchRunning = new HashSet<string>();
		private readonly HashSet<string> _tyreFetchAgain = new HashSet<string>();
		/// <summary>
		/// Lap number the grid currently shows per car. GridEnergyUpdate drops any fetch result for
		/// a different lap.
		/// </summary>
		private readonly Dictionary<string, int> _gridLapSeen = new Dictionary<string, int>();
		/// <summary>
		/// Latest gap in seconds and latest live position per car. Both are stored with each lap
		/// and pit record in the history.
		/// </summary>
		private readonly Dictionary<string, double?> _lastGapSeconds = new Dictionary<string, double?>();
		private readonly Dictionary<string, int?> _lastLivePosition = new Dictionary<string, int?>();
		/// <summary>
		/// Cars that have already sent a gap message since the last reset. The first one triggers a
		/// single lap-1 fetch.
		/// </summary>
		private readonly HashSet<string> _gapSeenCars = new HashSet<string>();
		/// <summary>
		/// Excel cell writes waiting for the next flush. They are filled only while _running is
		/// set, and on a failed incremental write they go back to the front.
		/// </summary>
		private readonly List<(string car, int lap, double value)> _pendingLaps = new List<(string car, int lap, double value)>();
		private readonly List<(string car, int pit, double[] values)> _pendingPits = new List<(string car, int pit, double[] values)>();

		private volatile bool _running;
		/// <summary>
		/// Set by enqueues and car registration, and cleared at the start of each flush. Anything
		/// enqueued during a flush therefore schedules another one.
		/// </summary>
		private volatile bool _dirty;
		/// <summary>
		/// Starts true, so the first flush always rebuilds the whole workbook from the history.
		/// </summary>
		private volatile bool _fullDirty = true;
		/// <summary>
		/// Incremented on reset and on session change. Async work captures the value before
		/// awaiting and discards its result when the value has changed since.
		/// </summary>
		private int _epoch;
		private CancellationTokenSource _cts;
		/// <summary>
		/// Mode string returned by the last write. WriterLoopAsync logs only when it changes.
		/// </summary>
		private string _lastMode = string.Empty;

		private DataTable _gridTable;
		private DataGridView _grid;
		/// <summary>
		/// Maps each car to its DataRow. Rows are created on demand in GridApply and read or
		/// changed only on the UI thread.
		/// </summary>
		private readonly Dictionary<string, DataRow> _gridRows = new Dictionary<string, DataRow>();
		private DataGridViewTextBoxColumn _posColumn;
		private DataGridViewTextBoxColumn _energyBarColumn;
		private DataGridViewTextBoxColumn _inOutColumn;
		private DataGridViewTextBoxColumn _compoundColumn;
		private DataGridViewTextBoxColumn _lastPitColumn;
		private DataGridViewTextBoxColumn _tyreTimeColumn;
		private DataGridViewTextBoxColumn _driverChangedColumn;
		private DataGridViewTextBoxColumn _pitCompoundColumn;
		/// <summary>
		/// Columns drawn under the shared "Last Pit Stop" header spanner.
		/// </summary>
		private DataGridViewColumn[] _lastPitGroup;
		private const string LastPitGroupTitle = "Last Pit Stop";

		private DataGridViewTextBoxColumn _sectorsColumn;
		private DataGridViewTextBoxColumn _secToOtColumn;
		/// <summary>
		/// Previous elapsed and time-of-day values from session status; -1 means none seen yet.
		/// DetectSessionRestart compares each new message against them.
		/// </summary>
		private double _lastElapsedSeen = -1;
		private double _lastTodSeen = -1;
		/// <summary>
		/// Pit penalty of the reference car. It is null when no reference car is set, and the Sec
		/// to OT column stays empty while it is null.
		/// </summary>
		private double? _lastPitPenalty;
		/// <summary>
		/// Volatile because OnPluginSettingsChanged replaces it while background fetch tasks may be
		/// reading it.
		/// </summary>
		private volatile ReportHistory _history;
		/// <summary>
		/// Layout of the last full workbook write: the car order and the highest lap and pit
		/// written. An incremental write is valid only while the sorted car list still equals
		/// _writtenCars.
		/// </summary>
		private List<string> _writtenCars;
		private int _writtenMaxLap;
		private int _writtenMaxPit;
		private object _workbookRef;
		private RibbonBar _ribbonBar;
		private TextBoxItem _txtRibbonPath;
		private TextBoxItem _txtRibbonSheet;
		private TextBoxItem _txtRibbonPitSheet;
		private ButtonItem _btnToggle;
		private LabelItem _lblService;
		private LocalSamplesService _localService;
		private int _servicePort;
		private bool _serviceEnabled;
		/// <summary>
		/// Latest safety car state. It is stored with every lap record and cleared by ResetAll.
		/// </summary>
		private volatile bool _safetyCarDeployed;

		// === CALVALOR: BrivoVik session auto-detection ===
		// Real session start (unix s): time of day - elapsed time at an arbitrary moment.
		private double? _realStartUnix;
		/// <summary>
		/// Key of the last session status handled by detection; null forces a new detection.
		/// _promptedKey is static, so all instances in the process ask at most once per key.
		/// </summary>
		private string _hhSessionKey;
		private static string _promptedKey;
		private static readonly object _promptSync = new object();
		/// <summary>
		/// Last positive SessionStartTime, used as a fallback start when no real start has been
		/// learned.
		/// </summary>
		private double _lastSessionStartTime;

		/// <summary>
		/// Allows at most six concurrent sample downloads from this instance.
		/// </summary>
		private readonly SemaphoreSlim _httpGate = new SemaphoreSlim(6);

		/// <summary>
		/// Mirrors of the plugin settings. ReadPluginConfig overwrites these defaults in the
		/// constructor and again on every settings change.
		/// </summary>
		private double _pitlaneSeconds = 30.0;
		private double _restartSeconds = 1.2;
		private int _consumptionAvgWindow = 15;
		private double _tyreChangeIntermedie = 0;
		private double _tyreChangeEstreme = 0;
		private double _tyreChangeTutte = 0;
		private string _tyreChangeSelection = "Nessuna";

		public ReportWorksheetControl()
		{
			Dock = DockStyle.Fill;
			Name = "Dashboard";
			// CALVALOR: settings are read here and re-applied whenever PluginSettings.Changed fires.
			ReadPluginConfig();
			// Runs after ReadPluginConfig because the history is looked up by the session id just
			// read.
			BindHistory();
			PluginSettings.Changed += OnPluginSettingsChanged;
			BuildGrid();
			Controls.Add(_grid);
			BuildRibbonBar();
			// Created after BuildRibbonBar so that StartLocalService can write its status into the
			// ribbon label.
			_localService = new LocalSamplesService(LookupLapValues, LookupTyres, AppendLog);
			StartLocalService();
			SessionAutoDetect.PrefetchAsync(AppendLog);
			PluginDataStore.ReferenceCarChanged += OnReferenceCarChanged;
			UpdatePitPenalty();
			// Reading Handle forces the window handle to exist. Only then does GridApply marshal
			// background calls with BeginInvoke; without a handle it runs the work inline on the
			// caller's thread.
			if (!IsHandleCreated) { var unused = Handle; }
			AppendLog("Dashboard pronta. Lo storico si raccoglie sempre; attiva il toggle per scrivere su Excel.");
		}

		// CALVALOR: in-memory history for the Dashboard, one shared instance per session id
		// from PluginDataStore.
		private void BindHistory()
		{
			_history = PluginDataStore.GetHistory(_sessionID);
		}

		private void ReadPluginConfig()
		{
			PluginConfig plugin = PluginSettings.Current;
			_sessionID = plugin.SessionID;
			_pitlaneSeconds = plugin.PitlaneSeconds;
			_restartSeconds = plugin.RestartSeconds;
			_consumptionAvgWindow = plugin.ConsumptionAvgWindow;
			_tyreChangeIntermedie = plugin.TyreChangeIntermedie;
			_tyreChangeEstreme = plugin.TyreChangeEstreme;
			_tyreChangeTutte = plugin.TyreChangeTutte;
			_tyreChangeSelection = plugin.TyreChangeSelection;
		}

		/// <summary>
		/// Reapplies the settings after a change. A new session id rebinds the history and clears
		/// the per-lap scheduling and pit caches, but it keeps the known cars and the grid rows.
		/// The local service restarts only when its port or enabled flag differs from the values
		/// captured at its last start. Pit times and the penalty are recomputed in every case,
		/// because pitlane and refill settings may have changed.
		/// </summary>
		private void OnPluginSettingsChanged()
		{
			try
			{
				string oldSession = _sessionID;
				ReadPluginConfig();
				if (_sessionID != oldSession)
				{
					BindHistory();
					lock (_sync)
					{
						// CALVALOR: invalidate fetches from the old session before they apply to
						// the new one.
						_epoch++;
						_nextLap.Clear();
						_pitOutLap.Clear();
						_gridLapSeen.Clear();
						_pitInByLap.Clear();
						_pitOutByOutLap.Clear();
						_finalLaps.Clear();
					}
					// Reset outside _sync. The calculator holds its own per-car state, which is
					// bound to the previous session's laps.
					_calculator.Reset();
					AppendLog("Session ID cambiato: uso lo storico condiviso della sessione " + _sessionID + ".");
				}
				// Compares against the values StartLocalService recorded, not against the previous
				// settings object.
				if (PluginSettings.Current.LocalServicePort != _servicePort ||
					PluginSettings.Current.LocalServiceEnabled != _serviceEnabled)
				{
					_localService.Stop();
					StartLocalService();
				}
				RecomputePitTimes();
				UpdatePitPenalty();
				_grid.Invalidate();
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE applicazione impostazioni plugin: " + ex.Message);
			}
		}

		// CALVALOR: the reference car changed: recompute the Pit Penalty and repaint.
		private void OnReferenceCarChanged()
		{
			UpdatePitPenalty();
		}

		/// <summary>
		/// Asks PitPenaltyCalculator for the reference car and stores null when no reference car is
		/// set. Any failure is logged and the previous value is kept.
		/// </summary>
		private void UpdatePitPenalty()
		{
			try
			{
				string referenceCar = PluginDataStore.ReferenceCar;
				_lastPitPenalty = string.IsNullOrEmpty(referenceCar)
					? (double?)null
					: PitPenaltyCalculator.Compute(_history, referenceCar, out _);
				if (_grid != null) _grid.Invalidate();
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE calcolo Pit Penalty: " + ex.Message);
			}
		}

		// CALVALOR: per-car history changed. Update the local grid and notify the other
		// worksheets; a null car means a history-wide change. When the change concerns the
		// reference car, the Pit Penalty is recomputed.
		private void OnHistoryChanged(string car)
		{
			UpdateGridTyres(car);
			PluginDataStore.NotifyHistoryChanged(_sessionID, car);
			string referenceCar = PluginDataStore.ReferenceCar;
			if (car == null || (!string.IsNullOrEmpty(referenceCar) && car == referenceCar)) UpdatePitPenalty();
		}

		/// <summary>
		/// Refreshes the tyre columns of one known car from the history. The lap tyres come from
		/// the current lap. The pit compounds come from the highest pit number recorded up to that
		/// lap; with pits 1 and 2 recorded it uses pit 2, and with none it uses pit 0. Unknown or
		/// non-positive laps leave the row untouched.
		/// </summary>
		private void UpdateGridTyres(string car)
		{
			if (string.IsNullOrEmpty(car)) return;
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
			}
			int lap = _history.GetCurrentLap(car);
			if (lap <= 0) return;
			(string compounds, string tyreLaps) tyres;
			// When the lap has no entry, TryGetValue leaves both strings null, and the row then
			// receives DBNull.
			_history.GetLapTyres(car, lap).TryGetValue(lap, out tyres);
			// CALVALOR: the column shows the tyres of the latest pit up to the current lap.
			var pits = _history.GetCarPits(car, lap);
			int currentPit = pits.Count > 0 ? pits.Max(p => p.PitNumber) : 0;
			int[] pitTyres = _history.GetTyres(car, currentPit);
			// "Missing" (no tyre set known yet for that pit) is drawn differently from an empty code.
			string pitCompounds = pitTyres == null
				? MissingPitCompounds
				: string.Join("|", pitTyres.Select(c => TyreApiClient.NameOf(c) ?? string.Empty));
			GridApply(car, row =>
			{
				row["Compounds"] = (object)tyres.compounds ?? DBNull.Value;
				row["TyreLaps"] = (object)tyres.tyreLaps ?? DBNull.Value;
				row["PitCompounds"] = (object)pitCompounds ?? DBNull.Value;
			});
		}

		private bool IsLastPitGroupColumn(int columnIndex)
		{
			if (_lastPitGroup == null) return false;
			foreach (var col in _lastPitGroup) if (col.Index == columnIndex) return true;
			return false;
		}

		/// <summary>
		/// Paints a grouped header cell. The label goes in the lower half; with a 46 px header it
		/// sits in the bottom 23 px, leaving the top for Grid_PaintGroupHeader.
		/// </summary>
		private void PaintGroupColumnHeader(DataGridViewCellPaintingEventArgs e)
		{
			e.PaintBackground(e.CellBounds, false);
			// lower half only: keep the top free for the group spanner
			var textBounds = new Rectangle(e.CellBounds.Left + 2, e.CellBounds.Top + e.CellBounds.Height / 2,
				e.CellBounds.Width - 4, e.CellBounds.Bottom - (e.CellBounds.Top + e.CellBounds.Height / 2));
			TextRenderer.DrawText(e.Graphics, e.Value as string ?? string.Empty,
				_grid.ColumnHeadersDefaultCellStyle.Font, textBounds,
				_grid.ColumnHeadersDefaultCellStyle.ForeColor,
				TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis);
			e.Handled = true;
		}

		// CALVALOR: draws the "Last Pit Stop" title centred over the grouped columns, one
		// level up from the individual header labels.
		private void Grid_PaintGroupHeader(object sender, PaintEventArgs e)
		{
			try
			{
				if (_lastPitGroup == null) return;
				Rectangle union = Rectangle.Empty;
				foreach (DataGridViewColumn col in _lastPitGroup)
				{
					if (!col.Visible) continue;
					Rectangle r = _grid.GetCellDisplayRectangle(col.Index, -1, false);
					if (r.Width <= 0) continue;
					union = union.IsEmpty ? r : Rectangle.Union(union, r);
				}
				if (union.IsEmpty) return;
				int topHalf = _grid.ColumnHeadersHeight / 2;
				// The union spans the full header height, so it is cut to the top half. With a 46
				// px header the title band is 23 px tall.
				union.Height = topHalf;
				using (var back = new SolidBrush(_grid.ColumnHeadersDefaultCellStyle.BackColor))
				{
					e.Graphics.FillRectangle(back, union);
				}
				TextRenderer.DrawText(e.Graphics, LastPitGroupTitle,
					_grid.ColumnHeadersDefaultCellStyle.Font, union,
					_grid.ColumnHeadersDefaultCellStyle.ForeColor,
					TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
				// simple bracket: a line under the title and two side lines down to the header bottom
				using (var pen = new Pen(Color.FromArgb(120, 130, 150)))
				{
					// Three lines form the bracket: one under the title, and two down the outer
					// edges to 3 px above the header bottom.
					e.Graphics.DrawLine(pen, union.Left + 4, union.Bottom - 1, union.Right - 5, union.Bottom - 1);
					e.Graphics.DrawLine(pen, union.Left, union.Top + 3, union.Left, _grid.ColumnHeadersHeight - 3);
					e.Graphics.DrawLine(pen, union.Right - 1, union.Top + 3, union.Right - 1, _grid.ColumnHeadersHeight - 3);
				}
			}
			catch
			{
			}
		}

		internal void ShowLogForm()
		{
			PluginLog.Show();
		}

		/// <summary>
		/// Builds the backing table and the columns. Table columns starting with an underscore hold
		/// helper values read by the painters and by sorting; no grid column is bound to them. Cell
		/// painting and formatting handlers are attached once here and switch on column index.
		/// </summary>
		private void BuildGrid()
		{
			_gridTable = new DataTable();
			_gridTable.Columns.Add("Position", typeof(int));
			_gridTable.Columns.Add("_PosTrend", typeof(string));
			_gridTable.Columns.Add("Sectors", typeof(int));
			_gridTable.Columns.Add("Car", typeof(string));
			_gridTable.Columns.Add("LapNumber", typeof(int));
			_gridTable.Columns.Add("InOut", typeof(string));
			_gridTable.Columns.Add("Compounds", typeof(string));
			_gridTable.Columns.Add("TyreLaps", typeof(string));
			_gridTable.Columns.Add("Energy", typeof(double));
			_gridTable.Columns.Add("PitNumber", typeof(int));
			_gridTable.Columns.Add("Consumption", typeof(string));
			_gridTable.Columns.Add("LapsToPit", typeof(string));
			_gridTable.Columns.Add("LastPit", typeof(double));
			_gridTable.Columns.Add("LastPitTime", typeof(double));
			_gridTable.Columns.Add("PitCompounds", typeof(string));
			_gridTable.Columns.Add("DriverChanged", typeof(bool));
			_gridTable.Columns.Add("TyreTime", typeof(double));
			_gridTable.Columns.Add("_IsDT", typeof(bool));
			_gridTable.Columns.Add("Gap", typeof(string));
			_gridTable.Columns.Add("_GapValue", typeof(double));
			_gridTable.Columns.Add("_Sort", typeof(int));
			_gridTable.Columns.Add("_Stale", typeof(bool));
			// New rows get _Sort 9999 in GridApply, so they sort last until a position arrives.
			// Ties are ordered by Car as text.
			_gridTable.DefaultView.Sort = "_Sort ASC, Car ASC";

			_grid = new DataGridView
			{
				Dock = DockStyle.Fill,
				DataSource = _gridTable.DefaultView,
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
			_grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(45, 55, 72);
			_grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White;
			_grid.ColumnHeadersDefaultCellStyle.Font = new Font(_grid.Font, FontStyle.Bold);
			_grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
			_grid.ColumnHeadersHeight = 46; // two header rows: group title (top) + column labels (bottom)
			// no painted lines between the grouped headers
			_grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
			_grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(45, 55, 72);
			_grid.DefaultCellStyle.SelectionForeColor = Color.White;
			_grid.DefaultCellStyle.Padding = new System.Windows.Forms.Padding(1);
			_grid.RowTemplate.Height = 26;

			_posColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Position", HeaderText = "Pos", FillWeight = 40F };
			_grid.Columns.Add(_posColumn);
			_sectorsColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Sectors", HeaderText = "Sett.", FillWeight = 30F };
			_grid.Columns.Add(_sectorsColumn);
			_grid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Car", HeaderText = "Car", FillWeight = 50F });
			_grid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "LapNumber", HeaderText = "Lap", FillWeight = 40F });
			_compoundColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Compounds", HeaderText = "Mescole", FillWeight = 60F };
			_grid.Columns.Add(_compoundColumn);
			_inOutColumn = new DataGridViewTextBoxColumn { DataPropertyName = "InOut", HeaderText = "In/Out", FillWeight = 45F };
			_grid.Columns.Add(_inOutColumn);
			// CALVALOR: the IN/OUT column gets a red/blue badge.
			_grid.CellFormatting += Grid_CellFormatting;
			_energyBarColumn = new DataGridViewTextBoxColumn { DataPropertyName = "Energy", HeaderText = "Energy %", FillWeight = 160F };
			_grid.Columns.Add(_energyBarColumn);
			_grid.CellPainting += Grid_CellPainting;
			_grid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "PitNumber", HeaderText = "Pit #", FillWeight = 40F });
			_grid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Consumption", HeaderText = "Consumo", FillWeight = 75F });
			_grid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "LapsToPit", HeaderText = "Laps to Pit", FillWeight = 60F });
			// Holds the energy percentage at pit exit. Grid_CellFormatting colours it green from
			// 99 up and red below.
			_lastPitColumn = new DataGridViewTextBoxColumn { DataPropertyName = "LastPit", HeaderText = "Energy%Out", FillWeight = 60F, DefaultCellStyle = new DataGridViewCellStyle { Format = "F2" } };
			_grid.Columns.Add(_lastPitColumn);
			var lastPitTimeColumn = new DataGridViewTextBoxColumn { DataPropertyName = "LastPitTime", HeaderText = "Energy Time", FillWeight = 60F, DefaultCellStyle = new DataGridViewCellStyle { Format = "F1" } };
			_grid.Columns.Add(lastPitTimeColumn);
			// The 26 px left padding keeps the formatted number clear of the symbol drawn at left
			// + 14 and of the 28 px wide "DT" text.
			_tyreTimeColumn = new DataGridViewTextBoxColumn { DataPropertyName = "TyreTime", HeaderText = "Tyre Time", FillWeight = 60F, DefaultCellStyle = new DataGridViewCellStyle { Format = "F1", Padding = new System.Windows.Forms.Padding(26, 1, 1, 1) } };
			_grid.Columns.Add(_tyreTimeColumn);
			// CALVALOR: four mini coloured circles (Soft white, Medium yellow, Hard red, Wet blue)
			_pitCompoundColumn = new DataGridViewTextBoxColumn { DataPropertyName = "PitCompounds", HeaderText = "Mescole", FillWeight = 40F };
			_grid.Columns.Add(_pitCompoundColumn);
			// CALVALOR: helmet icon when the driver changed at the pit (DriverChanged)
			_driverChangedColumn = new DataGridViewTextBoxColumn { DataPropertyName = "DriverChanged", HeaderText = "Driver Ch", FillWeight = 40F };
			_grid.Columns.Add(_driverChangedColumn);
			// Order within the group does not matter for drawing, since the spanner is the union
			// of the column rectangles.
			_lastPitGroup = new DataGridViewColumn[]
			{
				_lastPitColumn, lastPitTimeColumn, _tyreTimeColumn, _pitCompoundColumn, _driverChangedColumn
			};
			_grid.Paint += Grid_PaintGroupHeader;
			_grid.ColumnWidthChanged += (s, e) => _grid.Invalidate();
			_grid.Scroll += (s, e) => _grid.Invalidate();
			_grid.Columns.Add(new DataGridViewTextBoxColumn { DataPropertyName = "Gap", HeaderText = "Gap Leader", FillWeight = 70F });
			// Has no DataPropertyName: Grid_CellFormatting computes its text from other rows every
			// time the cell is formatted.
			_secToOtColumn = new DataGridViewTextBoxColumn { HeaderText = "Sec to OT", FillWeight = 60F };
			_grid.Columns.Add(_secToOtColumn);
		}

		// CALVALOR: Sec to OT = (Gap(i) - Gap(reference)) - Pit Penalty - pitlane - restart -
		// selected tyre change time; only for cars behind the reference car.
		private string ComputeSecToOtText(int rowIndex)
		{
			// Returns empty text for the reference car, for cars ahead of it, and whenever a gap,
			// a position or the penalty is missing. Example: car gap 70.50, reference gap 10.00,
			// penalty 20.00, pitlane 30.0, restart 1.2 and tyre change 0 give 60.50 − 51.20 =
			// 9.30, shown as "9.30". A negative result is shown as "-", and any exception yields
			// an empty cell.
			try
			{
				var rowView = _grid.Rows[rowIndex].DataBoundItem as DataRowView;
				if (rowView == null) return string.Empty;
				string referenceCar = PluginDataStore.ReferenceCar;
				if (string.IsNullOrEmpty(referenceCar) || !_lastPitPenalty.HasValue) return string.Empty;
				string car = rowView.Row["Car"] as string;
				if (string.IsNullOrEmpty(car) || car == referenceCar) return string.Empty;
				if (rowView.Row["_GapValue"] == DBNull.Value) return string.Empty;
				// The reference row is found through _gridRows. This is safe to read here because
				// formatting runs on the UI thread, where the rows are also changed.
				if (!_gridRows.TryGetValue(referenceCar, out DataRow reference)) return string.Empty;
				if (reference["Position"] == DBNull.Value || rowView.Row["Position"] == DBNull.Value) return string.Empty;
				int refPosition = (int)reference["Position"];
				int carPosition = (int)rowView.Row["Position"];
				// uses the exact stored gap, never the rounded display text
				if (carPosition <= refPosition) return string.Empty;
				if (reference["_GapValue"] == DBNull.Value) return string.Empty;
				double gapTargetNext = (double)rowView.Row["_GapValue"] - (double)reference["_GapValue"];
				double value = gapTargetNext - _lastPitPenalty.Value - _pitlaneSeconds - _restartSeconds - SelectedTyreChangeSeconds();
				return value < 0 ? "-" : value.ToString("F2", CultureInfo.InvariantCulture);
			}
			catch
			{
				return string.Empty;
			}
		}

		private double SelectedTyreChangeSeconds()
		{
			// Any other selection value, including "Nessuna", adds no tyre change time.
			switch (_tyreChangeSelection)
			{
				case "Intermedie": return _tyreChangeIntermedie;
				case "Estreme": return _tyreChangeEstreme;
				case "Tutte": return _tyreChangeTutte;
				default: return 0;
			}
		}

		public void SetWorkbookReference(object workbook)
		{
			_workbookRef = workbook;
		}

		/// <summary>
		/// Styles three columns on each format pass. IN gets a red badge and OUT a blue one, with
		/// the selection colours matched so the badge stays visible when the row is selected.
		/// Energy%Out is coloured by ApplyPercentColorStyle, and Sec to OT gets its computed text.
		/// Other columns and header rows keep the default formatting.
		/// </summary>
		private void Grid_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
		{
			try
			{
				if (e.RowIndex < 0) return;
				if (e.ColumnIndex == _inOutColumn.Index)
				{
					string state = e.Value as string;
					if (state != "IN" && state != "OUT") return;
					e.CellStyle.Font = new Font(_grid.Font, FontStyle.Bold);
					e.CellStyle.BackColor = state == "IN" ? Color.Red : Color.Blue;
					e.CellStyle.ForeColor = Color.White;
					e.CellStyle.SelectionBackColor = e.CellStyle.BackColor;
					e.CellStyle.SelectionForeColor = Color.White;
					return;
				}
				if (e.ColumnIndex == _lastPitColumn.Index)
				{
					// CALVALOR: the numeric value stays in the cell, the colour tells whether it is OK
					if (e.Value is double pct)
					{
						ApplyPercentColorStyle(e.CellStyle, pct);
					}
					return;
				}
				if (e.ColumnIndex == _secToOtColumn.Index)
				{
					e.Value = ComputeSecToOtText(e.RowIndex);
					// Marks the value as final so the grid does not try to apply its own
					// formatting to the computed text.
					e.FormattingApplied = true;
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Picks one symbol from thresholds in the current settings, checked in order. The first
		/// match wins: value ≤ 0 draws nothing, below TyreMin2 a cross, above TyreMax4 a triangle,
		/// from TyreLimit24 up four circles, and from TyreMin2 up two circles. With example
		/// thresholds 10, 20 and 30, the value 5 draws a cross, 15 two circles, 25 four circles and
		/// 35 the triangle.
		/// </summary>
		internal static void DrawTyreSymbol(Graphics g, Rectangle cell, double value, bool selected)
		{
			PluginConfig cfg = PluginSettings.Current;
			Color ink = selected ? Color.White : Color.Black;
			// The x position of 14 px falls inside the tyre-time column's 26 px left padding, so
			// the symbol sits left of the number.
			int x = cell.Left + 14, y = cell.Top + cell.Height / 2;
			SmoothingMode previous = g.SmoothingMode;
			g.SmoothingMode = SmoothingMode.AntiAlias;
			if (value <= 0)
			{
				// within tolerance: no symbol
			}
			else if (value < cfg.TyreMin2)
			{
				// single cross
				using (var cross = new Pen(ink, 1.5F))
				{
					g.DrawLine(cross, x - 6, y - 6, x + 6, y + 6);
					g.DrawLine(cross, x - 6, y + 6, x + 6, y - 6);
				}
			}
			else if (value > cfg.TyreMax4)
			{
				// warning triangle containing an exclamation mark
				Point[] tri = { new Point(x - 7, y + 7), new Point(x + 7, y + 7), new Point(x, y - 7) };
				using (var fill = new SolidBrush(Color.White))
				{
					g.FillPolygon(fill, tri);
				}
				using (var line = new Pen(Color.FromArgb(220, 38, 38), 2F) { LineJoin = LineJoin.Round })
				{
					g.DrawPolygon(line, tri);
				}
				using (var bar = new Pen(Color.Black, 1.6F))
				{
					g.DrawLine(bar, x, y - 2.5F, x, y + 1.5F);
				}
				using (var dot = new SolidBrush(Color.Black))
				{
					g.FillEllipse(dot, x - 1.2F, y + 3, 2.4F, 2.4F);
				}
			}
			else if (value >= cfg.TyreLimit24)
			{
				// four hollow circles
				using (var circle = new Pen(ink, 1.5F))
				{
					// Offsets −7 and +1 on both axes give a 2 × 2 block of 6 px circles around the
					// centre point.
					int[] offsets = { -7, 1 };
					foreach (int ox in offsets)
						foreach (int oy in offsets)
							g.DrawEllipse(circle, x + ox, y + oy, 6, 6);
				}
			}
			else if (value >= cfg.TyreMin2)
			{
				// two hollow circles
				using (var circle = new Pen(ink, 1.5F))
				{
					g.DrawEllipse(circle, x - 3, y - 7, 6, 6);
					g.DrawEllipse(circle, x - 3, y + 1, 6, 6);
				}
			}
			g.SmoothingMode = previous;
		}

		// CALVALOR: four mini coloured circles from a "Code1|Code2|Code3|Code4" string
		// (Soft white, Medium yellow, Hard red, Wet blue). Tyres reused from a previous pit
		// ("Used...") get a hollow dot inside the circle.
		internal static void DrawCompounds(Graphics g, Rectangle cell, string text, bool selected)
		{
			// Only a value with exactly four parts is drawn; any other split leaves the cell
			// blank.
			string[] codes = text.Split('|');
			if (codes.Length != 4) return;
			Color ink = selected ? Color.White : Color.Black;
			int cx = cell.Left + cell.Width / 2, cy = cell.Top + cell.Height / 2;
			SmoothingMode previous = g.SmoothingMode;
			g.SmoothingMode = SmoothingMode.AntiAlias;
			// Four 9 px circles in a 2 × 2 block around the cell centre. The columns start at cx −
			// 10 and cx + 1, and the rows at cy − 11 and cy.
			var offsets = new (int X, int Y)[]
			{
				(-10, -11), (1, -11),
				(-10, 0), (1, 0)
			};
			for (int i = 0; i < 4; i++)
			{
				var r = new Rectangle(cx + offsets[i].X, cy + offsets[i].Y, 9, 9);
				string code = codes[i] ?? string.Empty;
				// "UsedSoft" becomes "Soft", drawn as a white circle with a dot. The Missing and
				// NoChange test below uses the full code, so "UsedMissing" falls through to
				// CompoundColor, gets no colour, and is drawn as a grey ring.
				bool reused = code.StartsWith("Used", StringComparison.OrdinalIgnoreCase);
				string baseCode = reused ? code.Substring(4) : code;
				bool missing = string.Equals(code, "Missing", StringComparison.OrdinalIgnoreCase);
				if (missing || string.Equals(code, "NoChange", StringComparison.OrdinalIgnoreCase))
				{
					// "Missing" (tyres not known yet) is drawn in silver, "NoChange" in the ink colour
					Color color = missing ? Color.Silver : ink;
					using (var cross = new Pen(color, 1.5F))
					{
						g.DrawLine(cross, r.Left, r.Top, r.Right, r.Bottom);
						g.DrawLine(cross, r.Left, r.Bottom, r.Right, r.Top);
					}
					continue;
				}
				Color? fill = CompoundColor(baseCode);
				if (!fill.HasValue)
				{
					using (var ring = new Pen(Color.Gray, 1.5F))
					{
						g.DrawEllipse(ring, r);
					}
					continue;
				}
				using (var brush = new SolidBrush(fill.Value))
				{
					g.FillEllipse(brush, r);
				}
				using (var ring = new Pen(Color.Black, 1F))
				{
					g.DrawEllipse(ring, r);
					if (reused)
					{
						// reused from a previous pit: a hollow dot inside the circle
						var dot = new RectangleF(r.Left + 2.5F, r.Top + 2.5F, r.Width - 5f, r.Height - 5f);
						g.FillEllipse(Brushes.White, dot);
						g.DrawEllipse(ring, dot);
					}
				}
			}
			g.SmoothingMode = previous;
		}

		private static Color? CompoundColor(string compound)
		{
			// Matching is case-insensitive because of the lower-invariant conversion. Null or
			// unknown codes return null, which the caller draws as a grey ring.
			switch ((compound ?? string.Empty).ToLowerInvariant())
			{
				case "soft": return Color.White;
				case "medium": return Color.FromArgb(234, 179, 8);
				case "hard": return Color.FromArgb(220, 38, 38);
				case "wet": return Color.FromArgb(37, 99, 235);
				default: return null;
			}
		}

		// CALVALOR: four per-wheel lap numbers from a "FL|FR|RL|RR" string
		internal static void DrawTyreLaps(Graphics g, Rectangle cell, string text, Font font, bool selected)
		{
			// Needs exactly four values, in the same slot order as the compound circles.
			string[] values = text.Split('|');
			if (values.Length != 4) return;
			Color ink = selected ? Color.White : Color.Black;
			// One and a half points smaller than the grid font, but never below 6 pt.
			using (var small = new Font(font.FontFamily, Math.Max(6F, font.Size - 1.5F)))
			{
				// the numbers sit left and right of the compound circles, one line per axle
				int cx = cell.Left + cell.Width / 2, half = cell.Height / 2;
				// The left slots end at cx − 13 and the right slots start at cx + 13, just outside
				// the circle block from cx − 10 to cx + 10. The top pair is for the front wheels
				// and the bottom pair for the rear wheels.
				var slots = new[]
				{
					new Rectangle(cx - 39, cell.Top, 26, half), new Rectangle(cx + 13, cell.Top, 26, half),
					new Rectangle(cx - 39, cell.Top + half, 26, cell.Height - half), new Rectangle(cx + 13, cell.Top + half, 26, cell.Height - half)
				};
				for (int i = 0; i < 4; i++)
				{
					// Even indexes are the left wheels, right-aligned toward the circles; odd
					// indexes are left-aligned.
					TextFormatFlags flags = (i % 2 == 0 ? TextFormatFlags.Right : TextFormatFlags.Left)
						| TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine;
					TextRenderer.DrawText(g, values[i], small, slots[i], ink, flags);
				}
			}
		}

		// CALVALOR: draws the energy bar with the Energy% value centred on it.
		internal static void DrawEnergyBar(Graphics g, Rectangle cellBounds, double? value, bool stale, Font font)
		{
			// Insets the bar by 3 px on the top and left and by 4 px on the bottom and right.
			var rect = new Rectangle(cellBounds.X + 3, cellBounds.Y + 3, cellBounds.Width - 7, cellBounds.Height - 7);
			if (!value.HasValue)
			{
				// CALVALOR: "n/d" only once the row is marked stale, so an untouched row stays empty.
				if (!stale) return;
				using (var back = new SolidBrush(Color.FromArgb(232, 232, 232)))
				{
					g.FillRectangle(back, rect);
				}
				TextRenderer.DrawText(g, "n/d", font, rect, Color.Gray,
					TextFormatFlags.VerticalCenter | TextFormatFlags.HorizontalCenter | TextFormatFlags.SingleLine);
				return;
			}
			double v = value.Value;
			// The bar length is clamped to 0–100, but the text shows the raw value. For example,
			// 120 fills the bar and reads "120.0%".
			double clamped = Math.Max(0, Math.Min(100, v));
			using (var back = new SolidBrush(Color.FromArgb(232, 232, 232)))
			{
				g.FillRectangle(back, rect);
			}
			// Stale rows are grey whatever the level. Otherwise below 10 is red, below 30 orange
			// and the rest green; 25 on a 100 px bar gives an orange fill 25 px wide.
			Color color = stale ? Color.FromArgb(160, 160, 160)
				: v < 10 ? Color.FromArgb(220, 38, 38)
				: v < 30 ? Color.FromArgb(249, 150, 22)
				: Color.FromArgb(34, 160, 60);
			int width = (int)(rect.Width * clamped / 100.0);
			if (width > 0)
			{
				using (var brush = new SolidBrush(color))
				{
					g.FillRectangle(brush, new Rectangle(rect.X, rect.Y, width, rect.Height));
				}
			}
			TextRenderer.DrawText(g, v.ToString("F1") + "%", font, rect, Color.Black,
				TextFormatFlags.VerticalCenter | TextFormatFlags.HorizontalCenter | TextFormatFlags.SingleLine);
		}

		// CALVALOR: up/down marker = previous -> current position of that car
		internal static void DrawPositionTrend(Graphics g, Rectangle cellBounds, string trend, int? value, Font font, Color textColor)
		{
			// The marker takes the left 16 px and the number uses the rest. A null trend or
			// "first" draws no marker, only the number.
			var iconRect = new Rectangle(cellBounds.Left, cellBounds.Top, 16, cellBounds.Height);
			var textRect = new Rectangle(cellBounds.Left + 16, cellBounds.Top, cellBounds.Width - 16, cellBounds.Height);
			if (value.HasValue)
			{
				TextRenderer.DrawText(g, value.Value.ToString(), font, textRect, textColor,
					TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
			}
			if (trend == "same")
			{
				TextRenderer.DrawText(g, "=", font, iconRect, textColor,
					TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
			}
			else if (trend == "up" || trend == "down")
			{
				int cx = iconRect.Left + 6;
				int cy = iconRect.Top + iconRect.Height / 2;
				SmoothingMode previous = g.SmoothingMode;
				g.SmoothingMode = SmoothingMode.AntiAlias;
				Color color = trend == "up" ? Color.FromArgb(34, 160, 60) : Color.FromArgb(220, 38, 38);
				Point[] points = trend == "up"
					? new[] { new Point(cx - 5, cy + 4), new Point(cx + 5, cy + 4), new Point(cx, cy - 5) }
					: new[] { new Point(cx - 5, cy - 4), new Point(cx + 5, cy - 4), new Point(cx, cy + 5) };
				using (var brush = new SolidBrush(color))
				{
					g.FillPolygon(brush, points);
				}
				g.SmoothingMode = previous;
			}
		}

		internal static void ApplyPercentColorStyle(DataGridViewCellStyle cellStyle, double pct)
		{
			// Values from 99 up are green and the rest red. HandlePitOut stores 100 for readings
			// from 99.5 up, so 99.6 shows as 100.00 in green, while 98.7 is red.
			cellStyle.BackColor = pct >= 99.0
				? Color.FromArgb(34, 160, 60)
				: Color.FromArgb(220, 38, 38);
			cellStyle.ForeColor = Color.White;
			cellStyle.SelectionBackColor = cellStyle.BackColor;
			cellStyle.SelectionForeColor = Color.White;
		}

		// three small sector bars, green for completed sectors
		private static void DrawSectorBars(Graphics g, Rectangle cellBounds, int sectorsDone)
		{
			// The height is clamped to 8–16 px. A 26 px row gives min(18, 16) = 16 px. The three 4
			// px bars with two 4 px gaps take 20 px, centred in the cell.
			int barHeight = Math.Max(8, Math.Min(cellBounds.Height - 8, 16));
			const int barWidth = 4;
			const int gap = 4;
			int totalWidth = barWidth * 3 + gap * 2;
			int x = cellBounds.Left + (cellBounds.Width - totalWidth) / 2;
			int y = cellBounds.Top + (cellBounds.Height - barHeight) / 2;
			for (int i = 0; i < 3; i++)
			{
				Color color = i < sectorsDone ? Color.FromArgb(46, 160, 67) : Color.FromArgb(150, 150, 150);
				using (var brush = new SolidBrush(color))
				{
					g.FillRectangle(brush, x + i * (barWidth + gap), y, barWidth, barHeight);
				}
			}
		}

		// CALVALOR: helmet icon drawn from SVG path data (shell + vent, then the visor gap
		// filled in the background colour). Nothing is drawn when the driver did not change.
		internal static void DrawDriverChangeIcon(Graphics g, Rectangle cellBounds, bool changed, bool selected)
		{
			// Two passes: the shell and vent are filled in the helmet colour, then the visor shape
			// is filled in the background colour so it looks cut out. The selected colour matches
			// the grid's selection background.
			if (!changed) return;
			Color helmetColor = selected ? Color.White : Color.Black;
			Color visorColor = selected ? Color.FromArgb(45, 55, 72) : Color.White;
			var rect = new RectangleF(cellBounds.Left + 2, cellBounds.Top + 2, cellBounds.Width - 4, cellBounds.Height - 4);
			SmoothingMode previous = g.SmoothingMode;
			g.SmoothingMode = SmoothingMode.AntiAlias;
			using (GraphicsPath iconPath = SvgPathIcon.Build(HelmetViewBox, rect, new[] { HelmetShellPath, HelmetVentPath }))
			using (var brush = new SolidBrush(helmetColor))
			{
				g.FillPath(brush, iconPath);
			}
			using (GraphicsPath iconPath = SvgPathIcon.Build(HelmetViewBox, rect, new[] { HelmetVisorGapPath }))
			using (var brush = new SolidBrush(visorColor))
			{
				g.FillPath(brush, iconPath);
			}
			g.SmoothingMode = previous;
		}

		/// <summary>
		/// Paints the whole cell first, including the formatted number that the padding pushes
		/// right. Then it adds "DT" in the left 28 px, or the tyre symbol when the value is a
		/// number. A DT row shows only the text, because HandlePitOut and DoRecomputePitTimes store
		/// 0.0 for DT stops.
		/// </summary>
		internal static void PaintTyreTimeCell(DataGridViewCellPaintingEventArgs e, bool isDT, Font font)
		{
			e.Paint(e.CellBounds, DataGridViewPaintParts.All);
			bool selected = (e.State & DataGridViewElementStates.Selected) != 0;
			if (isDT)
			{
				var textRect = new Rectangle(e.CellBounds.Left, e.CellBounds.Top, 28, e.CellBounds.Height);
				using (var regular = new Font(font, FontStyle.Regular))
				{
					TextRenderer.DrawText(e.Graphics, "DT", regular, textRect, selected ? Color.White : Color.Black,
						TextFormatFlags.VerticalCenter | TextFormatFlags.HorizontalCenter | TextFormatFlags.SingleLine);
				}
			}
			else if (e.Value is double value)
			{
				DrawTyreSymbol(e.Graphics, e.CellBounds, value, selected);
			}
			e.Handled = true;
		}

		/// <summary>
		/// Custom cells paint only background, border and selection, then draw their own content
		/// and set Handled so the default text is not drawn. Header cells of the Last Pit group get
		/// the lower-half label, and other header cells keep the default painting. Exceptions are
		/// swallowed so one bad cell cannot stop the grid from painting.
		/// </summary>
		private void Grid_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
		{
			try
			{
				// CALVALOR: last-pit group headers get the "Last Pit Stop" spanner treatment
				if (e.RowIndex == -1 && e.ColumnIndex >= 0 && IsLastPitGroupColumn(e.ColumnIndex))
				{
					PaintGroupColumnHeader(e);
					return;
				}
				if (e.RowIndex < 0) return;
				if (e.ColumnIndex == _pitCompoundColumn.Index)
				{
					e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
					string text = e.Value as string;
					if (text != null) DrawCompounds(e.Graphics, e.CellBounds, text, (e.State & DataGridViewElementStates.Selected) != 0);
					e.Handled = true;
				}
				else if (e.ColumnIndex == _posColumn.Index)
				{
					e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
					bool selected = (e.State & DataGridViewElementStates.Selected) != 0;
					string trend = null;
					if (_grid.Rows[e.RowIndex].DataBoundItem is DataRowView posRowView)
						trend = posRowView.Row["_PosTrend"] as string;
					int? posValue = e.Value is int p ? p : (int?)null;
					DrawPositionTrend(e.Graphics, e.CellBounds, trend, posValue, _grid.Font, selected ? Color.White : Color.Black);
					e.Handled = true;
				}
				else if (e.ColumnIndex == _sectorsColumn.Index)
				{
					e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
					int sectors = e.Value is int s ? s : 0;
					DrawSectorBars(e.Graphics, e.CellBounds, sectors);
					e.Handled = true;
				}
				else if (e.ColumnIndex == _driverChangedColumn.Index)
				{
					e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
					if (e.Value is bool changed) DrawDriverChangeIcon(e.Graphics, e.CellBounds, changed, (e.State & DataGridViewElementStates.Selected) != 0);
					e.Handled = true;
				}
				else if (e.ColumnIndex == _compoundColumn.Index)
				{
					e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
					bool selected = (e.State & DataGridViewElementStates.Selected) != 0;
					if (e.Value is string text)
					{
						DrawCompounds(e.Graphics, e.CellBounds, text, selected);
					}
					// The compound cell also shows the per-wheel lap counts, read from the row's
					// TyreLaps value.
					if (_grid.Rows[e.RowIndex].DataBoundItem is DataRowView rowView && rowView.Row["TyreLaps"] is string laps)
					{
						DrawTyreLaps(e.Graphics, e.CellBounds, laps, _grid.Font, selected);
					}
					e.Handled = true;
				}
				else if (e.ColumnIndex == _tyreTimeColumn.Index)
				{
					bool isDT = false;
					if (_grid.Rows[e.RowIndex].DataBoundItem is DataRowView rowView
						&& rowView.Row["_IsDT"] != DBNull.Value)
						isDT = (bool)rowView.Row["_IsDT"];
					PaintTyreTimeCell(e, isDT, _grid.Font);
				}
				else if (e.ColumnIndex == _energyBarColumn.Index)
				{
					e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border | DataGridViewPaintParts.SelectionBackground);
					bool stale = false;
					var energyRowView = _grid.Rows[e.RowIndex].DataBoundItem as DataRowView;
					if (energyRowView != null && energyRowView.Row["_Stale"] != DBNull.Value)
						stale = (bool)energyRowView.Row["_Stale"];
					double? energyValue = e.Value is double d ? (double?)d : null;
					DrawEnergyBar(e.Graphics, e.CellBounds, energyValue, stale, _grid.Font);
					e.Handled = true;
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Every row change goes through here. Work from a background thread is queued with
		/// BeginInvoke and runs later, so callers pass in values computed beforehand. A car without
		/// a row gets one, with _Sort 9999 so it sorts last. Errors are logged, not thrown.
		/// </summary>
		private void GridApply(string car, Action<DataRow> apply)
		{
			Action work = () =>
			{
				try
				{
					if (!_gridRows.TryGetValue(car, out DataRow row))
					{
						row = _gridTable.NewRow();
						row["Car"] = car;
						row["_Sort"] = 9999;
						_gridTable.Rows.Add(row);
						_gridRows[car] = row;
					}
					apply(row);
				}
				catch (Exception ex)
				{
					AppendLog("ERRORE griglia car " + car + ": " + ex.Message);
				}
			};
			try
			{
				if (IsHandleCreated && InvokeRequired)
					BeginInvoke(work);
				else
					work();
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE Invoke griglia: " + ex.Message);
			}
		}

		/// <summary>
		/// Handles a data reset from the feed. The grid is cleared, the epoch is bumped so
		/// in-flight fetches are dropped, and lap scheduling, pending Excel writes and first-gap
		/// flags are forgotten. Known cars, the final-lap set and the pit time caches are kept, so
		/// energy already downloaded is served again from memory. The next flush rebuilds the whole
		/// workbook.
		/// </summary>
		private void ResetAll()
		{
			List<string> cars;
			Action clearGrid = () =>
			{
				try
				{
					_gridTable.Rows.Clear();
					_gridRows.Clear();
				}
				catch (Exception ex)
				{
					AppendLog("ERRORE reset griglia: " + ex.Message);
				}
			};
			try
			{
				// The clear is queued before the GridApply calls at the end. BeginInvoke runs
				// queued work in order, so the rows are recreated after the table is emptied, not
				// before.
				if (IsHandleCreated && InvokeRequired)
					BeginInvoke(clearGrid);
				else
					clearGrid();
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE Invoke reset griglia: " + ex.Message);
			}
			lock (_sync)
			{
				_epoch++;
				_gridLapSeen.Clear();
				_nextLap.Clear();
				_pitOutLap.Clear();
				_pendingLaps.Clear();
				_pendingPits.Clear();
				_gapSeenCars.Clear();
				cars = _knownCars.ToList();
			}
			_history.ResetLiveState();
			OnHistoryChanged(null); // history-wide change
			_safetyCarDeployed = false;
			_fullDirty = true;
			_dirty = true;
			foreach (string car in cars)
				GridApply(car, row => {});
			AppendLog("Reset ricevuto: griglia svuotata, rimessi i numeri car. Energia già scaricata mantenuta in cache.");
		}

		/// <summary>
		/// Refill percentage × FiaRefillSeconds + RestartSeconds. Example: 50% with 40 s and 1.2 s
		/// gives 0.5 × 40 + 1.2 = 21.2 s.
		/// </summary>
		internal static double PitTime(double lastPitPercent)
		{
			PluginConfig plugin = PluginSettings.Current;
			return lastPitPercent / 100.0 * plugin.FiaRefillSeconds + plugin.RestartSeconds;
		}

		/// <summary>
		/// Stop time minus pitlane minus refill time, clamped at zero. Example: 75.0 − 30.0 − 21.2
		/// = 23.8 s. LastPitTime must already be set; otherwise the tyre time is left unchanged.
		/// </summary>
		private void UpdateTyreTime(DataRow row, double stopTime)
		{
			if (row["LastPitTime"] == DBNull.Value) return;
			double tyreTime = stopTime - _pitlaneSeconds - (double)row["LastPitTime"];
			row["TyreTime"] = Math.Max(0.0, tyreTime);
		}

		private void RecomputePitTimes()
		{
			// Called from the settings change handler, which may run on any thread, so the row
			// changes are moved to the UI thread.
			if (IsHandleCreated && InvokeRequired)
				BeginInvoke(new Action(DoRecomputePitTimes));
			else
				DoRecomputePitTimes();
		}

		/// <summary>
		/// Recomputes refill time, tyre time and DT for each row whose current pit has both a
		/// refill difference and a stop time in the history. A stop shorter than the pitlane time,
		/// or a negative refill, counts as DT. For example, a 25 s stop with 30 s of pitlane is DT,
		/// and both times are then shown as 0.
		/// </summary>
		private void DoRecomputePitTimes()
		{
			try
			{
				foreach (DataRow row in _gridRows.Values)
				{
					if (row["Car"] == DBNull.Value || row["PitNumber"] == DBNull.Value) continue;
					string car = (string)row["Car"];
					int pitNumber = (int)row["PitNumber"];
					double? refillDiff = _history.GetPitRefillDiff(car, pitNumber);
					double? stopTime = _history.GetPitStopTime(car, pitNumber);
					if (!refillDiff.HasValue || !stopTime.HasValue) continue;
					row["LastPitTime"] = PitTime(refillDiff.Value);
					UpdateTyreTime(row, stopTime.Value);
					bool isDT = stopTime.Value < _pitlaneSeconds || refillDiff.Value < 0;
					row["_IsDT"] = isDT;
					if (isDT)
					{
						row["LastPitTime"] = 0.0;
						row["TyreTime"] = 0.0;
					}
				}
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE ricalcolo tempi pit: " + ex.Message);
			}
		}

		/// <summary>
		/// Runs on pit exit. The lap number is shown at once; the rest runs on a pool thread. The
		/// task reads the out-lap's first reading and the in-lap's last reading, from the history
		/// when present and otherwise by download, and derives the refill from them. It then
		/// updates the grid, records the pit in the history and queues the pit's Min and Max for
		/// Excel. Epoch checks after each await drop the result if a reset happened meanwhile.
		/// </summary>
		private void HandlePitOut(string car, int pitNumber, int outLap, double pitInSession, double pitOutSession, double stopTime, int lapNumber)
		{
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
			}
			// CALVALOR: set LapNumber to the out-lap number itself.
			if (outLap > 0) GridApply(car, row => row["LapNumber"] = outLap);
			int epoch = _epoch;
			_ = Task.Run(async () =>
			{
				// A failed download gives an empty response with all values null, so the pit is
				// still recorded and the row is marked stale.
				var outResp = await FetchLapCachedAsync(car, outLap) ?? new ReportEnergyResponse();
				if (epoch != _epoch) return;
				// CALVALOR: the out-lap's first reading is shown provisionally while the lap runs.
				if (outResp.First.HasValue)
				{
					_history.SetProvisionalOutLapFirst(car, outLap, outResp.First.Value);
					OnHistoryChanged(car);
				}
				// Falls back to the lap before the out-lap when the message carries no lap number.
				// With out-lap 21 the in-lap is 20.
				int inLap = lapNumber > 0 ? lapNumber : outLap - 1;
				double? lastLapLast = inLap > 0 ? _history.GetLast(car, inLap) : (double?)null;
				if (!lastLapLast.HasValue && inLap > 0)
				{
					var lastLapResp = await FetchLapCachedAsync(car, inLap);
					lastLapLast = lastLapResp?.Last;
				}
				if (epoch != _epoch) return;
				// CALVALOR: refill = out-lap First - in-lap Last.
				double? refillDiff = outResp.First.HasValue && lastLapLast.HasValue
					? outResp.First.Value - lastLapLast.Value
					: (double?)null;
				string lapsToPitAtOut = outResp.First.HasValue && inLap > 0
					? LapsToPitText(outResp.First.Value, _history.GetAverageConsumption(car, inLap, _consumptionAvgWindow), inLap)
					: null;
				GridApply(car, row =>
				{
					if (outResp.First.HasValue)
					{
						row["Energy"] = outResp.First.Value;
						row["_Stale"] = false;
					}
					else
					{
						row["_Stale"] = true;
					}
					if (pitNumber > 0) row["PitNumber"] = pitNumber;
					// CALVALOR: laps to pit estimated from the energy at pit exit
					if (lapsToPitAtOut != null) row["LapsToPit"] = lapsToPitAtOut;
					// Clears the previous stop's value. HandleLapMessage sets it again when the
					// out-lap's lap message allows the drivers to be compared.
					row["DriverChanged"] = DBNull.Value;
					if (outResp.First.HasValue)
						row["LastPit"] = outResp.First.Value >= 99.50 ? 100.0 : outResp.First.Value;
					if (refillDiff.HasValue)
					{
						row["LastPitTime"] = PitTime(refillDiff.Value);
						UpdateTyreTime(row, stopTime);
					}
					bool isDT = stopTime < _pitlaneSeconds || (refillDiff.HasValue && refillDiff.Value < 0);
					row["_IsDT"] = isDT;
					if (isDT) { row["LastPitTime"] = 0.0; row["TyreTime"] = 0.0; }
				});
				if (pitNumber > 0)
				{
					int? livePosition;
					lock (_sync) { _lastLivePosition.TryGetValue(car, out livePosition); }
					// Stored even when no energy was obtained, so the history still has the stop
					// with its times and position.
					_history.UpsertPit(car, pitNumber, lapNumber, outLap, pitInSession, pitOutSession, stopTime, outResp.First, outResp.Last, outResp.Min, outResp.Max, lastLapLast, livePosition);
					EnqueuePit(car, pitNumber, new[] { outResp.Min ?? MissingValue, outResp.Max ?? MissingValue });
					if (epoch == _epoch) OnHistoryChanged(car);
					AppendLog($"Pit {pitNumber} car {car} (out-lap {outLap}): first {FormatNullable(outResp.First)} last {FormatNullable(outResp.Last)} in {FormatSession(pitInSession)} out {FormatSession(pitOutSession)} stop {stopTime:F1} lap {lapNumber}");
				}
				else
				{
					AppendLog($"Pit car {car} con numero pit {pitNumber}: non salvato nello storico pit.");
				}
			});
		}

		private static string FormatNullable(double? v)
		{
			return v.HasValue ? v.Value.ToString("F2") : "null";
		}

		// ===== CALVALOR: consumption display helpers =====

		private static bool TryParseSeconds(string text, out double value)
		{
			return double.TryParse((text ?? string.Empty).Trim().Replace(',', '.'),
				NumberStyles.Float, CultureInfo.InvariantCulture, out value) && value >= 0;
		}

		private static string SecondsText(double v)
		{
			return v.ToString(CultureInfo.InvariantCulture);
		}

		private static string Fmt2(double v)
		{
			return v.ToString("F2", CultureInfo.InvariantCulture);
		}

		// "Laps to Pit" display: "N - [L]" where N = floor(energyRemaining / avgConsumption) and L
		// is lap + N. Null when the average consumption is not yet available.
		private static string LapsToPitText(double energy, double? avgConsumption, int lap)
		{
			// Example: energy 47.3 with an average of 4.1 per lap gives floor(11.54) = 11, so at
			// lap 20 the text is "11 - [31]". A missing, zero or negative average gives null.
			if (!avgConsumption.HasValue || avgConsumption.Value <= 0) return null;
			int fullLaps = (int)Math.Floor(energy / avgConsumption.Value);
			return fullLaps + " - [" + (lap + fullLaps) + "]";
		}

		/// <summary>
		/// Writes a lap's energy to the grid only if the grid still shows that lap. Consumption is
		/// shown as "3.95 - [4.02]", or "3.95 - [-]" before an average exists. A missing last
		/// reading only marks the row stale and keeps the earlier values.
		/// </summary>
		private void GridEnergyUpdate(string car, int lap, double? first, double? last, double? consumption)
		{
			lock (_sync)
			{
				// A car never seen in _gridLapSeen, or one now on another lap, makes a late result
				// a no-op for the grid. The history update done by the caller still stands.
				if (!_gridLapSeen.TryGetValue(car, out int current) || current != lap) return;
			}
			double? avgConsumption = _history.GetAverageConsumption(car, lap, _consumptionAvgWindow);
			string consumptionText = consumption.HasValue
				? Fmt2(consumption.Value) + " - [" + (avgConsumption.HasValue ? Fmt2(avgConsumption.Value) : "-") + "]"
				: null;
			string lapsToPit = last.HasValue ? LapsToPitText(last.Value, avgConsumption, lap) : null;
			GridApply(car, row =>
			{
				if (last.HasValue)
				{
					row["Energy"] = last.Value;
					row["_Stale"] = false;
					row["Consumption"] = (object)consumptionText ?? DBNull.Value;
					row["LapsToPit"] = (object)lapsToPit ?? DBNull.Value;
				}
				else
				{
					row["_Stale"] = true;
				}
			});
		}

		/// <summary>
		/// The "hh" format shows only the hours component of the span, with three decimals of
		/// seconds.
		/// </summary>
		internal static string FormatSession(double seconds)
		{
			return TimeSpan.FromSeconds(seconds).ToString(@"hh\:mm\:ss\.fff");
		}

		// CALVALOR: gaps can be negative; the value is round-tripped through "hh:mm:ss.fff"
		// to normalise it to millisecond precision, keeping the sign.
		private static double NormalizeGapSeconds(double rawSeconds)
		{
			bool negative = rawSeconds < 0;
			string formatted = FormatSession(Math.Abs(rawSeconds));
			double normalized = TimeSpan.ParseExact(formatted, @"hh\:mm\:ss\.fff", CultureInfo.InvariantCulture).TotalSeconds;
			return negative ? -normalized : normalized;
		}

		/// <summary>
		/// Example: 83.456 gives "1:23.456". Minutes are not wrapped at 60. Values TimeSpan cannot
		/// represent fall back to the raw number.
		/// </summary>
		internal static string FormatLapTimeText(double seconds)
		{
			try
			{
				TimeSpan ts = TimeSpan.FromSeconds(seconds);
				return ((int)ts.TotalMinutes) + ":" + ts.Seconds.ToString("D2") + "." + ts.Milliseconds.ToString("D3");
			}
			catch
			{
				return seconds.ToString(CultureInfo.InvariantCulture);
			}
		}

		/// <summary>
		/// Handles a lap message. For positive laps it records the lap in the history, including
		/// gap, live position and safety car state, and sets the current lap; on an out-lap it
		/// compares drivers with the previous lap. Then the grid row gets position, trend, lap,
		/// IN/OUT and reset sectors. Finally it schedules energy downloads for all laps not yet
		/// fetched and, on certain laps, a tyre refresh.
		/// </summary>
		private void HandleLapMessage(string car, LapUIUpdateMessage m)
		{
			int lap = m.LapNumber;
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
				// CALVALOR: remember which lap the grid is displaying, so a late fetch result
				// for an older lap does not overwrite the columns of the current one.
				_gridLapSeen[car] = lap;
			}
			int position = m.Position;
			bool isOutLap = m.IsOutLap;
			if (lap > 0)
			{
				eTrackStatus trackStatus = m.TrackStatus;
				// Safety car, full course yellow and Code60 all count as neutralised for the
				// history.
				bool neutralised = trackStatus == eTrackStatus.SafetyCar
					|| trackStatus == eTrackStatus.FullCourseYellow
					|| trackStatus == eTrackStatus.Code60;
				double? gapSeconds;
				int? livePosition;
				lock (_sync)
				{
					_lastGapSeconds.TryGetValue(car, out gapSeconds);
					_lastLivePosition.TryGetValue(car, out livePosition);
				}
				_history.UpsertLapMessage(car, lap, position, m.StintLapNumber, m.IsInLap, isOutLap, m.ElapsedTime, m.Laptime, BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(trackStatus), neutralised, _safetyCarDeployed, m.DriverName, gapSeconds, livePosition);
				_history.SetCurrentLap(car, lap);
				// CALVALOR: on the out-lap, compare the driver with the previous lap's one
				if (isOutLap && lap > 1)
				{
					string previousDriver = _history.GetDriverName(car, lap - 1);
					string currentDriver = m.DriverName;
					if (!string.IsNullOrEmpty(previousDriver) && !string.IsNullOrEmpty(currentDriver))
					{
						// Drivers are compared trimmed and case-insensitively. A change is
						// recorded against the pit whose out-lap this is and shown as the helmet
						// icon.
						bool driverChanged = !string.Equals(previousDriver.Trim(), currentDriver.Trim(), StringComparison.OrdinalIgnoreCase);
						_history.SetPitDriverChangedByOutLap(car, lap, driverChanged);
						GridApply(car, row => row["DriverChanged"] = driverChanged);
					}
				}
			}
			GridApply(car, row =>
			{
				if (position > 0)
				{
					int? previousPosition = row["Position"] != DBNull.Value ? (int?)(int)row["Position"] : null;
					row["_PosTrend"] = (object)ComputeTrendFromPrevious(previousPosition, position) ?? DBNull.Value;
					row["Position"] = position;
					row["_Sort"] = position;
				}
				// LapNumber never goes down. HandlePitOut may already have set the out-lap number,
				// and a lower lap arriving late keeps it.
				if (lap > 0 && (row["LapNumber"] == DBNull.Value || lap >= (int)row["LapNumber"]))
					row["LapNumber"] = lap;
				// CALVALOR: OUT is cleared on the out-lap or once the lap has reached the out-lap.
				if (isOutLap) row["InOut"] = string.Empty;
				else if (row["InOut"] as string == "OUT")
				{
					bool pastOutLap;
					lock (_sync)
					{
						pastOutLap = _pitOutLap.TryGetValue(car, out int outLap) && lap >= outLap;
					}
					if (pastOutLap) row["InOut"] = string.Empty;
				}
				row["Sectors"] = 0; // CALVALOR: a new lap starts with no sectors done
			});
			if (lap <= 0) return;
			OnHistoryChanged(car);
			int from;
			lock (_sync)
			{
				// Example: with next lap 5, a message for lap 8 fetches laps 5–8 and sets next to
				// 9. A late lap 3 then fetches only lap 3 and sets next to 4.
				from = _nextLap.TryGetValue(car, out int next) ? next : 1;
				if (lap < from) from = lap;
				_nextLap[car] = lap + 1;
			}
			int epoch = _epoch;
			// The range is downloaded lap by lap on a pool thread and stops as soon as the epoch
			// changes.
			_ = Task.Run(() => FetchRangeAsync(car, from, lap, epoch));
			int stintLap = m.StintLapNumber;
			bool noPitYet;
			lock (_sync)
			{
				noPitYet = !_pitOutLap.ContainsKey(car);
			}
			// Tyres are refreshed on stint laps 1, 5 and 10. Before the first pit exit they are
			// also refreshed on race laps 1, 5 and 10.
			if (stintLap == 1 || stintLap == 5 || stintLap == 10 || (noPitYet && (lap == 1 || lap == 5 || lap == 10)))
				RefreshTyres(car);
		}

		/// <summary>
		/// Downloads the car's pit tyre sets when the tyre API is enabled. A call made while a
		/// download for the same car is running only sets _tyreFetchAgain. The loop then runs
		/// exactly one more time and, once no request is pending, removes the car from
		/// _tyreFetchRunning under the lock. The session id and epoch are captured first, so
		/// results are discarded after a reset.
		/// </summary>
		private void RefreshTyres(string car)
		{
			if (!PluginSettings.Current.TyreApiEnabled) return;
			lock (_sync)
			{
				if (!_tyreFetchRunning.Add(car))
				{
					_tyreFetchAgain.Add(car);
					return;
				}
			}
			int epoch = _epoch;
			string session = _sessionID;
			_ = Task.Run(async () =>
			{
				while (true)
				{
					try
					{
						List<TyreApiClient.TyrePit> pits = await TyreApiClient.FetchPitsAsync(session, car, AppendLog);
						// The grid and listeners are notified only when SetCarTyres reports a
						// change.
						if (pits != null && epoch == _epoch && _history.SetCarTyres(car, pits.Select(p => (p.PitNumber, p.Codes, p.TyresNumber))))
							OnHistoryChanged(car);
					}
					catch (Exception ex)
					{
						AppendLog("ERRORE aggiornamento gomme car " + car + ": " + ex.Message);
					}
					lock (_sync)
					{
						if (!_tyreFetchAgain.Remove(car)) { _tyreFetchRunning.Remove(car); break; }
					}
				}
			});
		}

		/// <summary>
		/// Handles a gap message. Only messages of the gap-to-car-in-front type are used. The first
		/// such message for a car since the last reset also starts a lap-1 download.
		/// </summary>
		private void HandleGapMessage(string car, GapUIUpdateMessage m)
		{
			if (m.GapType != GapUIUpdateMessage.PositionType.GapToCarInFront) return;
			bool firstGap;
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
				firstGap = _gapSeenCars.Add(car);
			}
			if (firstGap)
			{
				// CALVALOR: on the first gap message of a car, fetch its lap 1.
				lock (_sync)
				{
					_gridLapSeen[car] = 1;
				}
				int epoch0 = _epoch;
				_ = Task.Run(async () =>
				{
					await FetchAndApplyLapAsync(car, 1, epoch0);
					if (epoch0 == _epoch) OnHistoryChanged(car);
				});
			}
			// CALVALOR: the gap column shows laps behind when the car is a whole lap or more
			// adrift (LapsBack > 0); otherwise the gap in seconds (may be negative).
			double? gapSeconds = m.LapsBack <= 0 ? NormalizeGapSeconds(m.Gap) : (double?)null;
			string gap = m.LapsBack > 0 ? "+" + m.LapsBack + " L" : gapSeconds.Value.ToString("F3", CultureInfo.InvariantCulture);
			GridApply(car, row =>
			{
				row["Gap"] = gap;
				row["_GapValue"] = gapSeconds.HasValue ? (object)gapSeconds.Value : DBNull.Value;
			});
			if (gapSeconds.HasValue)
				lock (_sync)
				{
					_lastGapSeconds[car] = gapSeconds.Value;
				}
		}

		private void HandleSectorMessage(string car, SectorUIUpdateMessage m)
		{
			// Only per-car sector messages count. SectorIndex is zero-based, so index 2 turns all
			// three bars green; anything outside 0–2 is ignored.
			if (m.SectorMode != eSectorTypes.Player) return;
			// CALVALOR: sectors count 1..3 within the current lap
			int done = m.SectorIndex + 1;
			if (done < 1 || done > 3) return;
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
			}
			GridApply(car, row => row["Sectors"] = done);
		}

		// CALVALOR: pit notifications set the IN/OUT state.
		private void HandlePitInOutState(string car, string state)
		{
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
			}
			GridApply(car, row => row["InOut"] = state);
		}

		// CALVALOR: on pit entry, fetch the lap the car is about to leave, so its data is
		// already there when the pit exit arrives.
		private void HandlePitInEnergyUpdate(string car, int lap)
		{
			if (lap <= 0) return;
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
				// Pointing the grid at the lap being left lets GridEnergyUpdate accept the result
				// of the fetch below.
				_gridLapSeen[car] = lap;
			}
			int epoch = _epoch;
			_ = Task.Run(async () =>
			{
				await FetchAndApplyLapAsync(car, lap, epoch);
				if (epoch == _epoch) OnHistoryChanged(car);
			});
		}

		// CALVALOR: PositionUIUpdateMessage.Position is the per-car standing position.
		private void HandlePositionMessage(string car, PositionUIUpdateMessage m)
		{
			// Only the Position type with a positive value is used. The value also goes to
			// _lastLivePosition, which later lap and pit records take from there.
			if (m.PosType != PositionUIUpdateMessage.PositionType.Position || m.Position <= 0) return;
			lock (_sync)
			{
				if (!_knownCars.Contains(car)) return;
			}
			int position = m.Position;
			GridApply(car, row =>
			{
				int? previousPosition = row["Position"] != DBNull.Value ? (int?)(int)row["Position"] : null;
				row["_PosTrend"] = (object)ComputeTrendFromPrevious(previousPosition, position) ?? DBNull.Value;
				row["Position"] = position;
				row["_Sort"] = position;
			});
			lock (_sync)
			{
				_lastLivePosition[car] = position;
			}
		}

		// CALVALOR: up / down marker relative to the previous position column value;
		// "first" marks the first assignment
		private static string ComputeTrendFromPrevious(int? previous, int current)
		{
			// Lower numbers are better places, so a move from 5 to 3 is "up" and from 3 to 5 is
			// "down".
			if (!previous.HasValue) return "first";
			if (current == previous.Value) return "same";
			return current < previous.Value ? "up" : "down";
		}

		private void BuildRibbonBar()
		{
			_ribbonBar = new RibbonBar { Text = "Dashboard" };
			_txtRibbonPath = new TextBoxItem("txtPathRpt") { Text = _excelPath, TextBoxWidth = 260 };
			// The text boxes write straight into the fields. StartReport, the writer loop and
			// SaveToXML read the current values.
			_txtRibbonPath.TextChanged += (s, e) => { _excelPath = _txtRibbonPath.Text; };
			_txtRibbonSheet = new TextBoxItem("txtSheetRpt") { Text = _sheetName, TextBoxWidth = 90 };
			_txtRibbonSheet.TextChanged += (s, e) => { _sheetName = _txtRibbonSheet.Text; };
			_txtRibbonPitSheet = new TextBoxItem("txtPitSheetRpt") { Text = _pitSheetName, TextBoxWidth = 90 };
			_txtRibbonPitSheet.TextChanged += (s, e) => { _pitSheetName = _txtRibbonPitSheet.Text; };
			_btnToggle = new ButtonItem("btnToggleRpt", "Excel OFF")
			{
				AutoCheckOnClick = true,
				ImagePosition = eImagePosition.Left,
				ImageFixedSize = new Size(20, 20)
			};
			// AutoCheckOnClick has already flipped Checked when Click runs. A failed start resets
			// it, and UpdateToggleUi then syncs the button with _running.
			_btnToggle.Click += (s, e) =>
			{
				// the button already toggled its checked state; keep the states in sync
				if (_btnToggle.Checked)
				{
					if (!StartReport()) _btnToggle.Checked = false;
				}
				else
				{
					StopReport();
				}
				UpdateToggleUi();
			};
			UpdateToggleUi();
			// the Excel file (typed or chosen with "..."), its sheets and the toggle, then the local
			// service status and the log
			var btnBrowse = new ButtonItem("btnBrowseRpt", "...");
			btnBrowse.Click += (s, e) => BrowseForFile();
			_ribbonBar.Items.Add(_txtRibbonPath);
			_ribbonBar.Items.Add(btnBrowse);
			_ribbonBar.Items.Add(_txtRibbonSheet);
			_ribbonBar.Items.Add(_txtRibbonPitSheet);
			_ribbonBar.Items.Add(_btnToggle);
			_lblService = new LabelItem("lblServiceRpt") { Text = "Webservice: -" };
			_ribbonBar.Items.Add(_lblService);
			var btnLog = new ButtonItem("btnLogRpt", "Log");
			btnLog.Click += (s, e) => ShowLogForm();
			_ribbonBar.Items.Add(btnLog);
			UniquifyItemNames(_ribbonBar);
		}

		// CALVALOR: every instance of this worksheet builds its ribbon with the same item
		// names; a per-control suffix keeps each instance's name set distinct.
		private void UniquifyItemNames(RibbonBar bar)
		{
			// The "N" format gives 32 hex digits without dashes, appended after an underscore.
			string suffix = "_" + _controlID.ToString("N");
			foreach (BaseItem item in bar.Items)
				item.Name = item.Name + suffix;
		}

		// CALVALOR: starts the local webservice when enabled and shows its status on the ribbon
		private void StartLocalService()
		{
			// Records the port and enabled flag so OnPluginSettingsChanged can tell when a restart
			// is needed.
			_servicePort = PluginSettings.Current.LocalServicePort;
			_serviceEnabled = PluginSettings.Current.LocalServiceEnabled;
			string text;
			if (_serviceEnabled)
			{
				_localService.Start(_servicePort);
				text = "Webservice: http://<ip>:" + _servicePort + "/sessions/{id}/cars/{car}/laps/{giro}";
			}
			else
			{
				AppendLog("Webservice locale disattivato nelle Impostazioni.");
				text = "Webservice: disattivato";
			}
			try
			{
				// Label and ribbon errors are swallowed so a failed status update cannot stop the
				// service start.
				if (_lblService != null) _lblService.Text = text;
				_ribbonBar?.Refresh();
			}
			catch
			{
			}
		}

		// CALVALOR: tyre lookups for the local service, served from the in-memory history
		private List<LocalSamplesService.TyreValues> LookupTyres(string session, string car)
		{
			// Answers only for this control's session id, compared trimmed and case-insensitively;
			// any other session returns null. Wheel values are taken in the order FL, FR, RL, RR,
			// and a missing tyre count becomes 0.
			if (!string.Equals((session ?? "").Trim(), (_sessionID ?? "").Trim(), StringComparison.OrdinalIgnoreCase)) return null;
			string key = car == null ? null : car.Trim();
			return _history.GetAllTyres(key)
				.Select(t => new LocalSamplesService.TyreValues { car = t.Car, pit = t.Pit, num_tyres = t.Ps ?? 0, tyre_fl = t.Tyres[0], tyre_fr = t.Tyres[1], tyre_rl = t.Tyres[2], tyre_rr = t.Tyres[3] })
				.ToList();
		}

		// CALVALOR: lap lookups for the local service. A final lap is served from memory;
		// only the lap after the current one is fetched, and only while no lap timing is known
		// for it; anything else returns null.
		private async Task<LocalSamplesService.LapValues> LookupLapValues(string session, string car, int lap)
		{
			if (!string.Equals((session ?? "").Trim(), (_sessionID ?? "").Trim(), StringComparison.OrdinalIgnoreCase)) return null;
			string key = (car ?? "").Trim();
			bool final;
			bool known;
			lock (_sync)
			{
				final = _finalLaps.Contains((key, lap));
				known = _knownCars.Contains(key);
			}
			if (final)
			{
				if (!_history.TryGetLapEnergy(key, lap, out double? ffirst, out double? flast, out double? fmin, out double? fmax)) return null;
				return ToLapValues(ffirst, flast, fmin, fmax);
			}
			// Example: with current lap 12 only lap 13 is fetched. Lap 12, lap 14 or an
			// unregistered car returns null.
			if (!known || lap <= 0 || lap != _history.GetCurrentLap(key) + 1) return null;	// only the next lap is downloadable
			if (_history.TryGetLapTiming(key, lap, out double milestone, out _, out _, out _))
				return null;
			// markFinal is false, so this request never adds the lap to _finalLaps; the lap can
			// still be downloaded again later.
			ReportEnergyResponse resp = await FetchLapAsync(key, lap, markFinal: false);
			return resp == null ? null : ToLapValues(resp.First, resp.Last, resp.Min, resp.Max);
		}

		/// <summary>
		/// All four values are rounded to two decimals, and nulls stay null.
		/// </summary>
		private static LocalSamplesService.LapValues ToLapValues(double? first, double? last, double? min, double? max)
		{
			return new LocalSamplesService.LapValues { First = Round2(first), Last = Round2(last), Max = Round2(max), Min = Round2(min) };
		}

		private static double? Round2(double? v)
		{
			return v.HasValue ? Math.Round(v.Value, 2) : (double?)null;
		}

		private void UpdateToggleUi()
		{
			_btnToggle.Checked = _running;
			_btnToggle.Text = _running ? "Excel ON" : "Excel OFF";
			_btnToggle.Image = _running ? IconFactory.Stop(20, enabled: true) : IconFactory.Play(20, enabled: true);
		}

		private void BrowseForFile()
		{
			try
			{
				// A save dialog lets a file name that does not exist yet be typed. OverwritePrompt
				// is off because the file is updated, not replaced.
				using (var dialog = new SaveFileDialog
				{
					Filter = "Excel (*.xlsx)|*.xlsx",
					OverwritePrompt = false,
					CheckFileExists = false,
					FileName = _excelPath
				})
				{
					if (dialog.ShowDialog() == DialogResult.OK)
					{
						_excelPath = dialog.FileName;
						_txtRibbonPath.Text = _excelPath;
					}
				}
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE selezione file: " + ex.Message);
			}
		}

		private static bool IsValidSheetName(string name)
		{
			// Follows Excel's sheet name rules: 1–31 characters and none of the listed characters.
			// Callers trim the name and pass a non-null string.
			return name.Length > 0 && name.Length <= 31
				&& name.IndexOfAny(new[] { '[', ']', ':', '*', '?', '/', '\\' }) < 0;
		}

		/// <summary>
		/// Starts the export on the UI thread. It validates the path and both sheet names, then
		/// drops pending writes because a full rewrite from the history covers them. It writes the
		/// structure synchronously, so errors are reported before the loop starts. Only then does
		/// it set _running and start the loop. Any failure returns false, and the click handler
		/// unchecks the toggle.
		/// </summary>
		private bool StartReport()
		{
			try
			{
				if (_running) return true;
				string path = (_excelPath ?? string.Empty).Trim();
				string sheet = (_sheetName ?? string.Empty).Trim();
				string pitSheet = (_pitSheetName ?? string.Empty).Trim();
				if (path.Length == 0)
				{
					AppendLog("Imposta il percorso del file Excel.");
					return false;
				}
				if (!IsValidSheetName(sheet) || !IsValidSheetName(pitSheet))
				{
					AppendLog("Nome foglio non valido (max 31 caratteri, senza [ ] : * ? / \\).");
					return false;
				}
				if (string.Equals(sheet, pitSheet, StringComparison.OrdinalIgnoreCase))
				{
					AppendLog("Il foglio Pit deve avere un nome diverso dal foglio Energy.");
					return false;
				}
				lock (_sync)
				{
					_pendingLaps.Clear();
					_pendingPits.Clear();
				}
				_fullDirty = true;
				string mode = FlushNow(path, sheet, pitSheet);
				_lastMode = mode;
				AppendLog("Struttura creata (" + (mode == "live" ? "Excel aperto: aggiornamento live" : "scrittura su file") + ").");
				_running = true;
				_cts = new CancellationTokenSource();
				_ = WriterLoopAsync(_cts.Token);
				AppendLog("Export Excel ATTIVO, foglio '" + sheet + "'.");
				return true;
			}
			catch (Exception ex)
			{
				_running = false;
				AppendLog("ERRORE avvio report: " + ex.Message);
				return false;
			}
		}

		/// <summary>
		/// Clears _running first, so EnqueueLap and EnqueuePit stop queuing. Then it cancels the
		/// loop and writes whatever is still pending. A failed final write is logged and does not
		/// stop the shutdown.
		/// </summary>
		private void StopReport()
		{
			try
			{
				_running = false;
				_cts?.Cancel();
				try
				{
					FlushNow((_excelPath ?? string.Empty).Trim(), (_sheetName ?? string.Empty).Trim(), (_pitSheetName ?? string.Empty).Trim());
				}
				catch (Exception ex)
				{
					AppendLog("ERRORE salvataggio finale: " + ex.Message);
				}
				AppendLog("Export Excel DISATTIVATO.");
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE stop report: " + ex.Message);
			}
		}

		/// <summary>
		/// Every two seconds, flushes only when something is dirty. The file work runs through
		/// Task.Run. A failed write sets _dirty again, so the next tick retries; cancellation ends
		/// the loop at the next delay.
		/// </summary>
		private async Task WriterLoopAsync(CancellationToken ct)
		{
			while (!ct.IsCancellationRequested)
			{
				try
				{
					await Task.Delay(FlushIntervalMs, ct);
				}
				catch (OperationCanceledException)
				{
					break;
				}
				if (!_dirty) continue;
				// CALVALOR: read the current settings here; the file I/O then happens on a pool
				// thread, so the UI stays responsive.
				string path = _excelPath;
				string sheet = _sheetName;
				string pitSheet = _pitSheetName;
				try
				{
					string mode = await Task.Run(() => FlushNow(
						(path ?? string.Empty).Trim(),
						(sheet ?? string.Empty).Trim(),
						(pitSheet ?? string.Empty).Trim()));
					if (mode != _lastMode)
					{
						_lastMode = mode;
						AppendLog(mode == "live"
							? "Excel aperto: aggiornamento live."
							: "Scrittura su file.");
					}
				}
				catch (Exception ex)
				{
					_dirty = true;
					AppendLog("ERRORE scrittura Excel (riprovo): " + ex.Message);
				}
			}
		}

		/// <summary>
		/// Writes pending data under _flushLock. A full rewrite happens when forced, on the first
		/// write, or when the sorted car list differs from the one last written. Otherwise only the
		/// queued cells are sent. A failed full write, or a missing sheet or file, forces a rebuild
		/// next time; any other failure puts the taken cells back at the front of the queues. The
		/// exception is then rethrown to the caller.
		/// </summary>
		private string FlushNow(string path, string sheet, string pitSheet)
		{
			lock (_flushLock)
			{
				// Cleared before the queues are taken, so a value enqueued during the write marks
				// the data dirty again.
				_dirty = false;
				List<string> cars;
				List<(string car, int lap, double value)> laps;
				List<(string car, int pit, double[] values)> pits;
				lock (_sync)
				{
					cars = _knownCars.ToList();
					laps = _pendingLaps.ToList();
					pits = _pendingPits.ToList();
					_pendingLaps.Clear();
					_pendingPits.Clear();
				}
				cars.Sort(CompareCars);
				bool fullRewrite = _fullDirty || _writtenCars == null || !cars.SequenceEqual(_writtenCars);
				try
				{
					if (fullRewrite)
					{
						// CALVALOR: a full rewrite is built from the in-memory history.
						ReportSnapshot snap = _history.BuildSnapshot(cars, MissingValue);
						string result = ExcelReportWriter.Write(path, sheet, pitSheet, snap);
						_writtenCars = cars;
						_writtenMaxLap = snap.MaxLap;
						_writtenMaxPit = snap.MaxPit;
						_fullDirty = false;
						return result;
					}
					// Nothing queued: no file access, and the previous mode is reported.
					if (laps.Count == 0 && pits.Count == 0) return _lastMode;
					var colOf = new Dictionary<string, int>();
					for (int i = 0; i < cars.Count; i++) colOf[cars[i]] = i;
					// Energy sheet: row = lap + 1, column = 2 + car index. Example: with cars "7",
					// "8", "50", car 8 lap 12 goes to row 13, column 3. The pit sheet uses two
					// columns per car; pit 2 of car 50 goes to row 3, columns 6 and 7.
					const int FirstDataRow = 1, FirstCol = 2;   // row FirstDataRow .. = laps/pits 1..; col 2 = first car
					var updates = new List<CellUpdate>();
					int newMaxLap = _writtenMaxLap, newMaxPit = _writtenMaxPit;
					foreach (var v in laps)
					{
						updates.Add(new CellUpdate { Pit = false, Row = v.lap + FirstDataRow, Col = FirstCol + colOf[v.car], Value = v.value });
						if (v.lap > newMaxLap) newMaxLap = v.lap;
					}
					foreach (var v in pits)
					{
						for (int f = 0; f < 2; f++)
						{
							updates.Add(new CellUpdate { Pit = true, Row = v.pit + FirstDataRow, Col = FirstCol + colOf[v.car] * 2 + f, Value = v.values[f], Format = ExcelReportWriter.PitFormats[f] });
						}
						if (v.pit > newMaxPit) newMaxPit = v.pit;
					}
					// keep the numbering columns complete (only the rows beyond what is written)
					for (int lap = _writtenMaxLap + 1; lap <= newMaxLap; lap++)
						updates.Add(new CellUpdate { Pit = false, Row = lap + FirstDataRow, Col = 1, Value = lap });
					for (int pit = _writtenMaxPit + 1; pit <= newMaxPit; pit++)
						updates.Add(new CellUpdate { Pit = true, Row = pit + FirstDataRow, Col = 1, Value = pit });
					string mode = ExcelReportWriter.WriteCells(path, sheet, pitSheet, updates);
					_writtenMaxLap = newMaxLap;
					_writtenMaxPit = newMaxPit;
					return mode;
				}
				catch (Exception ex)
				{
					_dirty = true;
					if (fullRewrite || ex is SheetMissingException || ex is FileNotFoundException)
						// file/sheets still may not exist: the next flush rebuilds the whole structure
						_fullDirty = true;
					else
					{
						lock (_sync)
						{
							// Put back at the front, so the original order is kept when the next
							// flush retries.
							_pendingLaps.InsertRange(0, laps);
							_pendingPits.InsertRange(0, pits);
						}
					}
					throw;
				}
			}
		}

		private void EnqueueLap(string car, int lap, double value)
		{
			// Values produced while export is off are not queued; StartReport's full rewrite takes
			// them from the history.
			if (!_running) return;
			lock (_sync)
			{
				_pendingLaps.Add((car, lap, value));
			}
			_dirty = true;
		}

		private void EnqueuePit(string car, int pit, double[] values)
		{
			if (!_running) return;
			lock (_sync)
			{
				_pendingPits.Add((car, pit, values));
			}
			_dirty = true;
		}

		/// <summary>
		/// Numbers compare numerically, so "7" comes before "50". Numeric ties such as "07" and "7"
		/// fall back to ordinal order, as do mixed pairs such as "50" and "A1".
		/// </summary>
		private static int CompareCars(string a, string b)
		{
			bool na = long.TryParse(a, out long va);
			bool nb = long.TryParse(b, out long vb);
			if (na && nb)
			{
				int c = va.CompareTo(vb);
				return c != 0 ? c : string.CompareOrdinal(a, b);
			}
			return string.CompareOrdinal(a, b);
		}

		private void RegisterCar(string car)
		{
			bool added;
			lock (_sync)
			{
				added = _knownCars.Add(car);
			}
			// A new car changes the sorted list, so the next flush does a full rewrite.
			if (added) _dirty = true;
		}

		private async Task FetchRangeAsync(string car, int from, int to, int epoch)
		{
			for (int lap = from; lap <= to; lap++)
			{
				if (epoch != _epoch) return;
				await FetchAndApplyLapAsync(car, lap, epoch);
			}
			// Listeners are notified once after the whole range, not once per lap, and only if no
			// reset happened meanwhile.
			if (epoch == _epoch) OnHistoryChanged(car);   // once per range
		}

		/// <summary>
		/// Stores the lap energy in the history, queues the last reading for Excel (MissingValue
		/// when absent) and updates the grid. A failed download, or an epoch changed during the
		/// await, leaves everything untouched.
		/// </summary>
		private async Task FetchAndApplyLapAsync(string car, int lap, int epoch)
		{
			ReportEnergyResponse resp = await FetchLapCachedAsync(car, lap);   // final laps are served from memory
			if (resp == null) return;
			if (epoch != _epoch) return;
			_history.UpsertLapEnergy(car, lap, resp.First, resp.Last, resp.Min, resp.Max);
			EnqueueLap(car, lap, resp.Last ?? MissingValue);
			double? consumption = _history.GetConsumption(car, lap);
			GridEnergyUpdate(car, lap, resp.First, resp.Last, consumption);
		}

		/// <summary>
		/// Makes a single-line preview: line breaks become spaces and the text is cut to 100
		/// characters. Empty input returns "(vuoto)".
		/// </summary>
		private static string Snippet(string body)
		{
			if (string.IsNullOrEmpty(body)) return "(vuoto)";
			body = body.Replace("\r", " ").Replace("\n", " ").Trim();
			return body.Length > 100 ? body.Substring(0, 100) : body;
		}

		private async Task<ReportEnergyResponse> FetchLapCachedAsync(string car, int lap)
		{
			// CALVALOR: a final lap is served from the in-memory history; other laps go
			// through FetchLapAsync.
			bool final;
			lock (_sync)
			{
				final = _finalLaps.Contains((car, lap));
			}
			// A final lap whose energy is missing from the history is downloaded again.
			if (final && _history.TryGetLapEnergy(car, lap, out double? first, out double? last, out double? min, out double? max))
				return new ReportEnergyResponse { First = first, Last = last, Min = min, Max = max };
			return await FetchLapAsync(car, lap);
		}

		// CALVALOR: fetches the lap's samples (one retry after 3 s on 404 / 5xx) and computes
		// the energy values with the shared SamplesEnergyCalculator.
		private async Task<ReportEnergyResponse> FetchLapAsync(string car, int lap, bool markFinal = true)
		{
			for (int attempt = 1; attempt <= 2; attempt++)
			{
			// The gate is released before the result is computed and before the retry delay, so
			// waiting retries do not hold one of the six slots.
			await _httpGate.WaitAsync();
			SamplesEnergyCalculator.FetchResult fetch;
			try
			{
				fetch = await SamplesEnergyCalculator.FetchSamplesAsync(_httpClient, _sessionID, car, lap, AppendLog);
			}
			finally
			{
				_httpGate.Release();
			}
			if (fetch.Samples != null) return ComputeLapEnergy(car, lap, fetch.Samples, markFinal);
			int status = fetch.StatusCode;
			// Any status other than 404 that is below 500 is logged and ends the attempt without a
			// retry. Two 404 or 5xx replies in a row give null after a single 3 s wait.
			if (status != 404 && status < 500) { AppendLog(fetch.Error); return null; }
			if (attempt == 1) { AppendLog(status + " campioni car " + car + " lap " + lap + ": riprovo tra 3s."); await Task.Delay(3000); }
			else AppendLog(status + " campioni car " + car + " lap " + lap + " anche al secondo tentativo: non riprovo.");
			}
			return null;
		}

		/// <summary>
		/// Sets the sample window for the calculator. Example: lap end 3605.2 with lap time 98.4
		/// gives [3506.8, 3605.2]. Without timing, the window starts at the previous lap's elapsed
		/// time and is open-ended. For lap 1, or when that time is unknown, it starts at 0.
		/// </summary>
		private ReportEnergyResponse ComputeLapEnergy(string car, int lap, List<(double elapsed, double energy)> samples, bool markFinal)
		{
			// CALVALOR: when the lap timing is known, the range is [lap end - lap time, lap end];
			// otherwise it starts at the previous lap's elapsed time and stays open.
			bool hhRange = _history.TryGetLapTiming(car, lap, out double lapEnd, out double lapTime,
				out bool isPitInLap, out bool isPitOutLap);
			double? pitInSeconds;
			double? pitOutSeconds;
			lock (_sync)
			{
				if (!_pitInByLap.TryGetValue((car, lap), out double pitIn)) pitInSeconds = null; else pitInSeconds = pitIn;
				if (!_pitOutByOutLap.TryGetValue((car, lap), out double pitOut)) pitOutSeconds = null; else pitOutSeconds = pitOut;
			}
			// A recorded pit-in or pit-out time marks the lap as a pit lap even if the lap timing
			// said otherwise.
			if (pitInSeconds.HasValue) isPitInLap = true;
			if (pitOutSeconds.HasValue) isPitOutLap = true;
			double rangeStart;
			double? rangeEnd;
			if (hhRange)
			{
				rangeStart = lapEnd - lapTime;
				rangeEnd = lapEnd;
			}
			else
			{
				rangeStart = lap > 1 ? _history.GetElapsedForLap(car, lap - 1) ?? 0 : 0;
				rangeEnd = null;
			}
			SamplesEnergyCalculator.Result r = _calculator.Compute(car, samples, rangeStart, rangeEnd, pitOutSeconds, pitInSeconds, isPitOutLap, isPitInLap);
			// A lap is final only when its timing bounded the window and the caller allows it.
			// Later requests for it are then served from the history.
			if (hhRange && markFinal)
			{
				lock (_sync)
				{
					_finalLaps.Add((car, lap));
				}
			}
			if (!r.First.HasValue) AppendLog("Campioni car " + car + " lap " + lap + ": " + r.Note + " (ricevuti " + r.SamplesReceived + ", in range " + r.SamplesInRange + ")");
			return new ReportEnergyResponse { First = r.First, Last = r.Last, Min = r.Min, Max = r.Max };
		}

		/// <summary>
		/// Prefixes every line so these entries stand out in the shared plugin log.
		/// </summary>
		private void AppendLog(string message)
		{
			PluginLog.Append("Dashboard: " + message);
		}

		public bool ReinitializationFlag { get; set; }

		public bool RequiresPaint => true;

		public bool RunsInUIThread => true;

		public bool UseBulkInitialization => false;

		/// <summary>
		/// Returns null: the control supplies no messages, database messages or requests to the
		/// host.
		/// </summary>
		public List<IUIUpdateMessage> BroadcastUIUpdateMessages() => null;

		public List<BrivoVik.Core.Definitions.UIUpdate.Database.IUIDbMessage> GetDatabaseMessages() => null;

		public DatabaseRequest[] GetDatabaseRequests() => null;

		public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID) => null;

		/// <summary>
		/// Session status arriving through paint goes through the same handling as when it arrives
		/// as a message.
		/// </summary>
		public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
		{
			OnSessionStatus(aSessionUIUpdateMessage);
		}

		// CALVALOR: BrivoVik session auto-detection. The session key is rebuilt from id, names
		// and type; on a new key the names are matched against the API sessions, with the year
		// taken from the real session start when known.
		private void OnSessionStatus(SessionStatusUIUpdateMessage m)
		{
			try
			{
				if (m == null) return;
				// Runs before _lastSessionStartTime is updated, so the restart check compares the
				// new start against the previous one.
				DetectSessionRestart(m);
				if (m.SessionStartTime > 0) _lastSessionStartTime = m.SessionStartTime;
				UpdateRealStart(m);
				// Any change in id, names or type gives a new key and a new detection. While
				// auto-detection is off the key is cleared, so turning it back on detects again.
				string key = m.SessionID + "|" + m.SessionName + "|" + m.UserAppliedSessionName + "|" + m.SessionType;
				if (!PluginSettings.Current.SessionAutoDetectEnabled)
					_hhSessionKey = null;
				else if (key != _hhSessionKey)
				{
					_hhSessionKey = key;
					if (!string.IsNullOrWhiteSpace(m.SessionName) || !string.IsNullOrWhiteSpace(m.UserAppliedSessionName))
					{
						double? hhStart = HhStartUnix();
						int? hhYear = hhStart.HasValue ? new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(hhStart.Value).Year : (int?)null;
						AppendLog("Sessione HH: nome '" + m.UserAppliedSessionName + "' (feed '" + m.SessionName
							+ "'), anno " + (hhYear?.ToString(CultureInfo.InvariantCulture) ?? "n/d") + ".");
						_ = DetectSessionAsync(m.SessionName, m.UserAppliedSessionName, m.SessionType.ToString(), hhYear, key);
					}
				}
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE lettura sessione HH: " + ex.Message);
			}
		}

		/// <summary>
		/// Learns the real session start as time of day minus elapsed time. Example: 1,700,000,500
		/// − 500 gives 1,700,000,000. Changes of 1 s or less are treated as jitter and ignored.
		/// Elapsed time ≤ 0, or a time of day in no known unit, leaves the start unchanged.
		/// </summary>
		private void UpdateRealStart(SessionStatusUIUpdateMessage m)
		{
			if (m.SessionTime <= 0) return;
			double? tod = ToUnixSeconds(m.TimeOfDay);
			if (!tod.HasValue) return;
			double candidate = tod.Value - m.SessionTime;
			if (_realStartUnix.HasValue && Math.Abs(candidate - _realStartUnix.Value) <= 1) return;
			_realStartUnix = candidate;
			AppendLog("Partenza vera sessione HH: " + new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(candidate).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
				+ " UTC (time of day - elapsed " + FormatSession(m.SessionTime) + ").");
		}

		// Asks once per session key whether to associate the matched API session.
		private void PromptMatch(string id, string seasonId, string eventId, string label, string hhLabel, string key)
		{
			// A detection result for a key that is no longer current is ignored.
			if (key != _hhSessionKey) return;
			lock (_promptSync)
			{
				if (_promptedKey == key) return;
				_promptedKey = key;
			}
			PluginConfig cfg = PluginSettings.Current;
			DialogResult choice = MessageBox.Show(this,
				"La sessione HH '" + hhLabel + "' corrisponde alla sessione API:" + Environment.NewLine
				+ label + Environment.NewLine + Environment.NewLine
				+ "Season ID " + seasonId + ", Event ID " + eventId + ", Session ID " + id + Environment.NewLine
				+ "Attuali: Season ID " + cfg.SeasonID + ", Event ID " + cfg.EventID + ", Session ID " + cfg.SessionID
				+ Environment.NewLine + Environment.NewLine + "Associare questa sessione?",
				"CalvaLor - Sessione", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
			if (choice != DialogResult.Yes) { AppendLog("Sessione: associazione con " + id + " non confermata, restano Season " + cfg.SeasonID + ", Event " + cfg.EventID + ", Session " + cfg.SessionID + "."); return; }
			cfg = PluginSettings.Current;   // re-read: the dialog may have been open for a while
			if (cfg.SeasonID == seasonId && cfg.EventID == eventId && cfg.SessionID == id) return;
			AppendLog("Sessione: Season/Event/Session " + cfg.SeasonID + "/" + cfg.EventID + "/" + cfg.SessionID + " -> " + seasonId + "/" + eventId + "/" + id + " '" + label + "'.");
			PluginConfig next = cfg.Clone();
			next.SeasonID = seasonId;
			next.EventID = eventId;
			next.SessionID = id;
			// CALVALOR: applying raises PluginSettings.Changed -> OnPluginSettingsChanged.
			PluginSettings.Apply(next);
		}

		private double? HhStartUnix()
		{
			// The learned real start wins. Otherwise the last reported start time is used after
			// unit conversion, which may be null.
			return _realStartUnix ?? ToUnixSeconds(_lastSessionStartTime);
		}

		// Normalise an HH time value (unix s / ms / excel serial days) to unix seconds
		private static double? ToUnixSeconds(double v)
		{
			// Example: 1.7e12 read as milliseconds becomes 1.7e9 seconds. Values in none of the
			// three ranges, such as 0, give null.
			if (v > 1e9 && v < 1e10) return v;                       // unix seconds
			if (v > 1e12 && v < 1e13) return v / 1000.0;              // unix milliseconds
			if (v > 20000 && v < 80000) return (v - 25569) * 86400d;  // Excel serial days -> seconds
			return null;
		}

		private void RestartSessionCheck(string reason)
		{
			_hhSessionKey = null;       // force a fresh HH session detection
			_realStartUnix = null;      // relearn the real start
			lock (_promptSync) { _promptedKey = null; }   // allow the next confirmation again
			AppendLog("Sessione: " + reason + ", la verifica del nome sessione verra' rifatta.");
		}

		/// <summary>
		/// Decides whether the session restarted, using the first check that fires. Elapsed time
		/// going back by more than 30 s: 1200 to 1150 fires, 1200 to 1180 does not. Then time of
		/// day going back by more than 30 s, then the start anchor moving by more than 60 s, then
		/// the reported start time changing by more than 1 s. The stored values are updated
		/// afterwards, and time of day only when positive.
		/// </summary>
		private void DetectSessionRestart(SessionStatusUIUpdateMessage m)
		{
			CultureInfo culture = CultureInfo.InvariantCulture;
			double el = m.SessionTime, tod = m.TimeOfDay;
			// elapsed jumped backwards (small tolerance for message reordering)
			if (_lastElapsedSeen >= 0 && el + 30 < _lastElapsedSeen)
				RestartSessionCheck("elapsed HH tornato indietro (" + FormatSession(_lastElapsedSeen) + " -> " + FormatSession(Math.Max(0, el)) + ")");
			// time of day jumped backwards
			else if (_lastTodSeen > 0 && tod > 0 && tod + 30 < _lastTodSeen)
				RestartSessionCheck("time of day HH tornato indietro (" + _lastTodSeen.ToString(culture) + " -> " + tod.ToString(culture) + ")");
			// the anchor between the two clocks (time of day - elapsed) moved by more than a minute
			else if (_lastTodSeen > 0 && tod > 0 && _lastElapsedSeen >= 0
				&& Math.Abs(tod - el - (_lastTodSeen - _lastElapsedSeen)) > 60)
				RestartSessionCheck("partenza HH (ToD - elapsed) spostata di " + (tod - el - (_lastTodSeen - _lastElapsedSeen)).ToString("0", culture) + " s");
			else
			{
				double? prevStart = ToUnixSeconds(_lastSessionStartTime);
				double? newStart = ToUnixSeconds(m.SessionStartTime);
				if (prevStart.HasValue && newStart.HasValue && Math.Abs(newStart.Value - prevStart.Value) > 1)
					RestartSessionCheck("start sessione HH cambiato (" + _lastSessionStartTime.ToString(culture) + " -> " + m.SessionStartTime.ToString(culture) + ")");
			}
			_lastElapsedSeen = el;
			if (tod > 0) _lastTodSeen = tod;
		}

		/// <summary>
		/// Resolves the session on a pool thread. It checks the key again after the await, then
		/// moves to the UI thread for the log entry or the modal prompt. The label joins the
		/// distinct non-blank names with "' / '".
		/// </summary>
		private async Task DetectSessionAsync(string name, string userName, string type, int? hhYear, string key)
		{
			try
			{
				var (id, seasonId, eventId, label) = await SessionAutoDetect.ResolveAsync(name, userName, type, hhYear, AppendLog);
				if (key != _hhSessionKey) return;   // stale detection
				string hhLabel = string.Join("' / '", new[] { name, userName }.Where(n => !string.IsNullOrWhiteSpace(n)).Distinct());
				Action apply = () =>
				{
					PluginConfig cfg = PluginSettings.Current;
					if (id == null) AppendLog("Sessione: nessuna sessione API per '" + hhLabel + "', restano Season " + cfg.SeasonID + ", Event " + cfg.EventID + ", Session " + cfg.SessionID + ".");
					else PromptMatch(id, seasonId, eventId, label, hhLabel, key);
				};
				if (IsHandleCreated && InvokeRequired) BeginInvoke(apply);
				else apply();
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE ricerca sessione: " + ex.Message);
			}
		}

		/// <summary>
		/// Dispatches every feed message by type. A full reset redoes session detection and clears
		/// the data. Car messages of the target class are registered and get a grid row. Pit-in
		/// marks the car IN and fetches the lap being left. A new stop with a positive index
		/// records the pit-out times, marks the car OUT and handles the exit. Any exception is
		/// logged with its stack trace, so one bad message does not stop the ones after it.
		/// </summary>
		public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
		{
			try
			{
				if (anUpdateMessage is ResetUIUpdateMessage)
				{
					RestartSessionCheck("reset da HH");
					ResetAll();
				}
				else if (anUpdateMessage is ResetSessionUIUpdateMessage)
					// CALVALOR: a session reset only redoes the session detection; the data
					// reset stays tied to ResetUIUpdateMessage.
					RestartSessionCheck("reset sessione da HH");
				else if (anUpdateMessage is SessionStatusUIUpdateMessage session)
					OnSessionStatus(session);
				else if (anUpdateMessage is CarUIUpdateMessage cm)
				{
					string carId = cm.ItemID;
					string category = cm.CategoryString;
					if (!string.IsNullOrEmpty(carId) && string.Equals(category?.Trim(), TargetClass, StringComparison.OrdinalIgnoreCase))
					{
						RegisterCar(carId);
						GridApply(carId, row => { });
					}
				}
				else if (anUpdateMessage is LapUIUpdateMessage lap)
				{
					string carId = lap.ItemID;
					if (string.IsNullOrEmpty(carId)) return;
					HandleLapMessage(carId, lap);
				}
				else if (anUpdateMessage is SectorUIUpdateMessage sector)
				{
					string carId = sector.ItemID;
					if (string.IsNullOrEmpty(carId)) return;
					HandleSectorMessage(carId, sector);
				}
				else if (anUpdateMessage is PositionUIUpdateMessage pos)
				{
					string carId = pos.ItemID;
					if (string.IsNullOrEmpty(carId)) return;
					HandlePositionMessage(carId, pos);
				}
				else if (anUpdateMessage is GapUIUpdateMessage gap)
				{
					string carId = gap.ItemID;
					if (string.IsNullOrEmpty(carId)) return;
					HandleGapMessage(carId, gap);
				}
				else if (anUpdateMessage is SafetyCarUIUpdateMessage safetyCar)
				{
					_safetyCarDeployed = safetyCar.SafetyCarDeployed;
				}
				else if (anUpdateMessage is PitstopUIUpdateMessage pit)
				{
					string carId = pit.ItemID;
					if (string.IsNullOrEmpty(carId)) return;
					if (pit.MessageType == PitstopUIUpdateMessage.PitStopMessageType.PitIn) {
						// CALVALOR: record the pit-in elapsed for the lap being left, mark the
						// car IN and fetch that lap's energy right away.
						if (pit.LapNumber > 0)
						{
							lock (_sync)
							{
								// Stored before the energy fetch is started, so ComputeLapEnergy
								// for this lap already sees the pit-in time.
								_pitInByLap[(carId, pit.LapNumber)] = pit.PitInSessionTime;
							}
						}
						HandlePitInOutState(carId, "IN");
						HandlePitInEnergyUpdate(carId, pit.LapNumber);
					}
					else if (pit.MessageType == PitstopUIUpdateMessage.PitStopMessageType.NewStop) {
						// CALVALOR: pit exit is where the pit is recorded into the grid / Excel /
						// history, and the car is marked OUT.
						if (pit.PitStopIndex > 0) {
							lock (_sync)
							{
								// Also records the pit-in time again when it comes with the stop,
								// covering a pit-in message that was never received.
								_pitOutLap[carId] = pit.PitOutLapNumber;
								_pitOutByOutLap[(carId, pit.PitOutLapNumber)] = pit.PitOutSessionTime;
								if (pit.LapNumber > 0) _pitInByLap[(carId, pit.LapNumber)] = pit.PitInSessionTime;
							}
							HandlePitInOutState(carId, "OUT");
							HandlePitOut(carId, pit.PitStopIndex, pit.PitOutLapNumber, pit.PitInSessionTime, pit.PitOutSessionTime, pit.StopTime, pit.LapNumber);
						}
					}
				}
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE CRITICO in ReceiveUIUpdateMessage: " + ex.ToString());
			}
		}

		public bool CanBeSavedInLayout => true;

		public Guid ControlID => _controlID;

		public bool IsAddedToProject { get; set; }

		public bool RenameAllowed => true;

		public Control WorksheetControl => this;

		public System.Drawing.Icon WorksheetIcon => null;

		public string WorksheetName
		{
			get => Name;
			// The rename event is raised only when the name actually changes.
			set
			{
				if (value != Name)
				{
					Name = value;
					WorksheetNameChanged?.Invoke(this, value);
				}
			}
		}

		public event AddNewWorksheetEventHandler AddNewWorksheet;
		public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
		public event WorksheetNameChangedEventHandler WorksheetNameChanged;

		/// <summary>
		/// Stops the export loop and the local service and unhooks the static settings and
		/// reference-car events, so they no longer call into this control after it is closed.
		/// </summary>
		public bool CloseWorksheet()
		{
			_running = false;
			_cts?.Cancel();
			_localService?.Stop();
			PluginSettings.Changed -= OnPluginSettingsChanged;
			PluginDataStore.ReferenceCarChanged -= OnReferenceCarChanged;
			return true;
		}

		public HHRibbonBar[] GetRibbonBars() => null;

		public RibbonBar[] GetRibbonBar() => new[] { _ribbonBar };

		public IProjectObject GetWorksheetProjectControl() => null;

		/// <summary>
		/// Only ExcelPath, SheetName and PitSheetName are read; other elements are ignored. The
		/// ribbon boxes are then filled so they show the loaded values.
		/// </summary>
		public void LoadFromXML(System.Xml.XmlElement parentXMLElement)
		{
			foreach (System.Xml.XmlElement el in parentXMLElement.ChildNodes)
			{
				switch (el.Name)
				{
					case "ExcelPath": _excelPath = el.InnerText; break;
					case "SheetName": _sheetName = el.InnerText; break;
					case "PitSheetName": _pitSheetName = el.InnerText; break;
				}
			}
			if (_txtRibbonPath != null) _txtRibbonPath.Text = _excelPath;
			if (_txtRibbonSheet != null) _txtRibbonSheet.Text = _sheetName;
			if (_txtRibbonPitSheet != null) _txtRibbonPitSheet.Text = _pitSheetName;
		}

		public void SaveToXML(System.Xml.XmlElement parentXMLElement)
		{
			AppendXmlChild(parentXMLElement, "ExcelPath", _excelPath);
			AppendXmlChild(parentXMLElement, "SheetName", _sheetName);
			AppendXmlChild(parentXMLElement, "PitSheetName", _pitSheetName);
		}

		/// <summary>
		/// Null values are written as empty elements, so LoadFromXML reads them back as empty
		/// strings.
		/// </summary>
		private static void AppendXmlChild(System.Xml.XmlElement parent, string name, string value)
		{
			System.Xml.XmlDocument doc = parent.OwnerDocument;
			System.Xml.XmlElement el = doc.CreateElement(name);
			el.InnerText = value ?? string.Empty;
			parent.AppendChild(el);
		}
	}
}
