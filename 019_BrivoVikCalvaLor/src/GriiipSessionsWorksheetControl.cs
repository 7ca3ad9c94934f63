/*
 * Shows race sessions from a paged web endpoint in a read-only grid, narrowed by four cascading
 * drop-downs for year, series, event and session. Sessions live in one static list shared by every
 * instance. The constructor fills that list from a JSON file in the user's application data
 * folder, or from the network when no file can be read. LoadAsync fetches pages on a worker thread
 * through FetchAsync, merges them into the list by session id, saves the file and calls
 * FillCombos. FillCombos rebuilds each drop-down from the sessions left by the filters above it
 * and ends by rebinding the grid. The four current selections are kept in fields, so they survive
 * rebuilding and can be written to and read back from the worksheet layout XML.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using DevComponents.DotNetBar;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Workbook;

namespace BrivoVik.CalvaLor
{
	/// <summary>
	/// Scarica le sessioni griiip delle serie configurate e le espone con filtri a cascata
	/// (anno → serie → evento → sessione).
	/// </summary>
	public class GriiipSessionsWorksheetControl : UserControl, IWorksheetControlInternal
	{
		private const string BaseUrl = "https://insights.griiip.com/meta/sessions";
		/// <summary>
		/// Upper bound on requests per FetchAsync call, so a server that keeps returning later
		/// dates cannot keep the loop running without end.
		/// </summary>
		private const int MaxPages = 200;
		// Sovrapposizione di sicurezza oltre l'ultima sessione in cache: così la sessione
		// "più recente" viene sempre riletta.
		private const int RefreshOverlapDays = 14;
		/// <summary>
		/// Sentinel shown as the first entry of every drop-down and stored as the selection of any
		/// level that is not filtered.
		/// </summary>
		private const string All = "(tutti)";
		/// <summary>
		/// Earliest start kept: FetchAsync starts here when the cache holds no dated session, and
		/// Keep drops anything older.
		/// </summary>
		private static readonly DateTime FromUtc = new DateTime(2025, 1, 1, 0, 0, 0, DateTimeKind.Utc);
		/// <summary>
		/// Compared as strings against SeriesId, and each one is sent as its own seriesIds query
		/// parameter.
		/// </summary>
		private static readonly string[] SeriesIds = { "10", "396", "409" };

		/// <summary>
		/// One client for all requests; a request over 30 seconds throws, and LoadAsync catches and
		/// logs it.
		/// </summary>
		private static readonly HttpClient _http = new HttpClient { Timeout = TimeSpan.FromSeconds(30) };
		/// <summary>
		/// Static, so every instance of the control reads and replaces the same list; null means
		/// nothing loaded yet, which is not the same as an empty list.
		/// </summary>
		private static List<GriiipSession> _cache; // cache in memoria
		/// <summary>
		/// One session as read from the endpoint or the cache file; the two ignored properties are
		/// derived and not written to JSON.
		/// </summary>
		internal sealed class GriiipSession
		{
			public string Id { get; set; }
			public string Series { get; set; }
			public string SeriesId { get; set; }
			public string Event { get; set; }
			public string Name { get; set; }
			public DateTime? Start { get; set; }

			/// <summary>
			/// Two-digit year of the start, e.g. a start in 2025 gives "25"; empty when the start
			/// is unknown, so SetItems leaves it out of the year list.
			/// </summary>
			[System.Text.Json.Serialization.JsonIgnore] public string Year => Start?.ToString("yy", CultureInfo.InvariantCulture) ?? string.Empty;
			/// <summary>
			/// Grid text, e.g. event "Monza" and name "Race 1" give "Monza - Race 1".
			/// </summary>
			[System.Text.Json.Serialization.JsonIgnore] public string Label => Event + " - " + Name;
		}

		private RibbonBar _ribbonBar;
		private ComboBoxItem _cmbYear;
		private ComboBoxItem _cmbSeries;
		private ComboBoxItem _cmbEvent;
		private ComboBoxItem _cmbSession;
		private ButtonItem _btnRefresh;
		private readonly DataGridView _grid;

		/// <summary>
		/// Also appended to every ribbon item name in BuildRibbonBar, so the names stay distinct
		/// when several instances exist.
		/// </summary>
		private readonly Guid _controlID = Guid.NewGuid();
		private bool _busy; // evita refresh concorrenti

		/// <summary>
		/// True while FillCombos sets items and indices, so OnComboChanged ignores the
		/// SelectedIndexChanged events this triggers.
		/// </summary>
		private bool _filling;
		/// <summary>
		/// Wanted selections, one per level; FillCombos resets to All any selection that no longer
		/// matches.
		/// </summary>
		private string _selYear = All;
		private string _selSeries = All;
		private string _selEvent = All;
		private string _selSession = All;

		public GriiipSessionsWorksheetControl()
		{
			Dock = DockStyle.Fill;
			Name = "Sessioni griiip";

			_grid = new DataGridView
			{
				Dock = DockStyle.Fill,
				ReadOnly = true,
				AllowUserToAddRows = false,
				AllowUserToDeleteRows = false,
				AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
				SelectionMode = DataGridViewSelectionMode.CellSelect,
				RowHeadersVisible = false,
				BackgroundColor = SystemColors.Window
			};
			Controls.Add(_grid);

			BuildRibbonBar();

			// Reading Handle creates the native window now, before the combos are filled or a load
			// starts.
			if (!IsHandleCreated)
				_ = Handle;

			// Con la cache persistente la lista è già pronta a ogni avvio: si scarica solo se manca.
			if (_cache == null) _cache = LoadCacheFile();
			// A null cache here means no readable file, so the first list comes from the network,
			// and LoadAsync fills the combos when it ends.
			if (_cache != null)
				FillCombos();
			else
				_ = LoadAsync();
		}

		private ComboBoxItem NewCombo(string name, int width)
		{
			ComboBoxItem c = new ComboBoxItem(name)
			{
				ComboWidth = width,
				DropDownStyle = ComboBoxStyle.DropDownList
			};
			// Every combo uses the same handler, which rereads all four selections.
			c.SelectedIndexChanged += (s, e) => OnComboChanged();
			return c;
		}

		private void BuildRibbonBar()
		{
			_ribbonBar = new RibbonBar { Text = "Sessioni griiip" };
			_cmbYear = NewCombo("cmbYearGr", 60);
			_cmbSeries = NewCombo("cmbSeriesGr", 160);
			_cmbEvent = NewCombo("cmbEventGr", 180);
			_cmbSession = NewCombo("cmbSessionGr", 160);

			_btnRefresh = new ButtonItem("btnRefreshGr", "Refresh");
			// LoadAsync returns at once if a load is already running.
			_btnRefresh.Click += async (s, e) => await LoadAsync();

			ButtonItem btnLog = new ButtonItem("btnLogGr", "Log");
			btnLog.Click += (s, e) => PluginLog.Show();

			_ribbonBar.Items.Add(new LabelItem("lblYearGr") { Text = "Anno:" });
			_ribbonBar.Items.Add(_cmbYear);
			_ribbonBar.Items.Add(new LabelItem("lblSeriesGr") { Text = "Serie:" });
			_ribbonBar.Items.Add(_cmbSeries);
			_ribbonBar.Items.Add(new LabelItem("lblEventGr") { Text = "Evento:" });
			_ribbonBar.Items.Add(_cmbEvent);
			_ribbonBar.Items.Add(new LabelItem("lblSessionGr") { Text = "Sessione:" });
			_ribbonBar.Items.Add(_cmbSession);
			_ribbonBar.Items.Add(_btnRefresh);
			_ribbonBar.Items.Add(btnLog);
			string suffix = "_" + _controlID.ToString("N");
			// Labels and buttons get the suffix too, since the loop covers every item added above.
			foreach (BaseItem item in _ribbonBar.Items) item.Name = item.Name + suffix;
		}

		/// <summary>Percorso del file locale delle sessioni griiip (persiste tra un avvio e l'altro).</summary>
		private static string CacheFile
		{
			get
			{
				return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CalvaLor", "griiip_sessions_v2.json");
			}
		}

		private static void AppendLog(string message)
		{
			PluginLog.Append("griiip: " + message);
		}

		private static List<GriiipSession> LoadCacheFile()
		{
			try
			{
				if (!File.Exists(CacheFile)) return null;
				List<GriiipSession> list = JsonSerializer.Deserialize<List<GriiipSession>>(File.ReadAllText(CacheFile));
				// Filtering on load makes Keep's rules hold for the file contents as well,
				// whatever was saved.
				list = list?.Where(Keep).ToList();
				if (list != null)
					AppendLog(list.Count + " sessioni caricate dal file locale (Refresh per aggiornare).");
				return list;
			}
			catch (Exception ex)
			{
				AppendLog("file locale sessioni non leggibile, si riscarica: " + ex.Message);
				// Returning null rather than an empty list makes the constructor start a download.
				return null;
			}
		}

		private static void SaveCacheFile(List<GriiipSession> list)
		{
			try
			{
				Directory.CreateDirectory(Path.GetDirectoryName(CacheFile));
				File.WriteAllText(CacheFile, JsonSerializer.Serialize(list));
			}
			catch (Exception ex)
			{
				// A failed save is only logged; the in-memory list is already updated.
				AppendLog("ERRORE salvataggio file locale sessioni: " + ex.Message);
			}
		}

		/// <summary>
		/// Carica le sessioni griiip, incrementale: ri-legge solo dall'ultima sessione in cache meno 14
		/// giorni di sicurezza e fonde le sessioni lette con quelle già in cache, poi salva il file locale.
		/// Usato all'apertura (se non c'è cache) e dal tasto Refresh.
		/// </summary>
		private async Task LoadAsync()
		{
			if (_busy) return;
			_busy = true;
			_btnRefresh.Enabled = false;
			try
			{
			List<GriiipSession> old = _cache ?? new List<GriiipSession>();
			DateTime from = FromUtc;
			// Max over nullable values skips nulls and gives null when no session has a start, so
			// such a cache fetches from FromUtc.
			DateTime? last = old.Where(s => s.Start.HasValue).Select(s => s.Start).Max();
			// E.g. a last start of 20 March 2025 gives 6 March, later than FromUtc, so that
			// becomes the start; a last start of 10 January 2025 gives a date in late December
			// 2024, so FromUtc stays.
			if (last.HasValue && last.Value.AddDays(-RefreshOverlapDays) > from)
				from = last.Value.AddDays(-RefreshOverlapDays);
			var sw = System.Diagnostics.Stopwatch.StartNew();
			// FetchAsync runs on the thread pool; this await keeps the UI context, so the code
			// after it, which sets the cache and fills the combos, runs on the UI thread.
			var (fresh, pages) = await Task.Run(() => FetchAsync(from));
			// A null list means an HTTP error status; the cache is left as it was, but the combos
			// are still refilled.
			if (fresh != null)
			{
				// Old sessions with an empty id are dropped here, and for a repeated id only the
				// first is kept.
				var byId = old.Where(s => !string.IsNullOrEmpty(s.Id))
					.GroupBy(s => s.Id).ToDictionary(g => g.Key, g => g.First());
				// Counted before the merge, so only ids missing from the old list count as new.
				int added = fresh.Count(s => !byId.ContainsKey(s.Id));
				foreach (var s in fresh)
				{
					// A fresh copy replaces the cached one with the same id, so changed names or
					// times inside the overlap window are picked up.
					byId[s.Id] = s;
				}
				// Keep runs again so entries from the old list also meet the current rules.
				var merged = byId.Values.Where(Keep).ToList();
				_cache = merged;
				await Task.Run(() => SaveCacheFile(merged));
				AppendLog("lette " + fresh.Count + " sessioni da " + from.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) +
					" in " + pages + " pagine (" + sw.Elapsed.TotalSeconds.ToString("0.0", CultureInfo.InvariantCulture) + " s), " +
					added + " nuove, totale " + merged.Count + ".");
			}
			FillCombos();
			}
			catch (Exception ex)
			{
				AppendLog("ERRORE lettura sessioni: " + ex.Message);
				// Network, timeout and JSON errors end here, and the combos keep what they showed.
				return;
			}
			finally
			{
				_busy = false;
				_btnRefresh.Enabled = true;
			}
		}

		/// <summary>
		/// Legge le sessioni da fromUtc nelle serie configurate, pagina per pagina, con paginazione
		/// in avanti via dateTime. Si ferma quando una pagina non porta ID nuovi o non fa avanzare la data.
		/// </summary>
		private static async Task<(List<GriiipSession> list, int pages)> FetchAsync(DateTime fromUtc)
		{
			// The cursor moves to the latest start seen on each page; items at exactly that
			// instant come back on the next page and are skipped through seen.
			DateTime cursor = fromUtc;
			var result = new List<GriiipSession>();
			var seen = new HashSet<string>();
			int pages = 0;
			while (pages < MaxPages)
			{
				string url = BaseUrl +
					"?dateTime=" + Uri.EscapeDataString(cursor.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) + "Z") +
					"&forward=true" + string.Concat(SeriesIds.Select(id => "&seriesIds=" + id)) + "&domains=RealWorld";
				pages++;
				// ResponseHeadersRead lets the body be parsed from the stream instead of being
				// buffered first.
				using (HttpResponseMessage resp = await _http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(false))
				{
					if (!resp.IsSuccessStatusCode)
					{
						AppendLog("ERRORE " + (int)resp.StatusCode + " " + url);
						return (null, pages);
					}
					int added = 0;
					DateTime? maxStart = null;
					using (Stream stream = await resp.Content.ReadAsStreamAsync().ConfigureAwait(false))
					using (JsonDocument doc = await JsonDocument.ParseAsync(stream).ConfigureAwait(false))
					{
						foreach (JsonElement item in Items(doc.RootElement))
						{
							GriiipSession s = new GriiipSession
							{
								Id = Str(item, "id"),
								Name = Str(item, "name"),
								Event = Str(item, "event", "name"),
								Series = First(Str(item, "series", "name"), Str(item, "event", "series", "name"),
									Str(item, "season", "series", "name")),
								SeriesId = First(Str(item, "series", "id"), Str(item, "event", "series", "id"),
									Str(item, "season", "series", "id")),
								Start = Date(Str(item, "startTime"))
							};
							// The latest start is taken over all items, including repeats and
							// sessions Keep drops, so paging advances even when nothing on a page
							// is kept.
							if (s.Start.HasValue && (!maxStart.HasValue || s.Start > maxStart)) maxStart = s.Start;
							// Items with no id, or an id already seen on an earlier page, are not
							// counted as new.
							if (string.IsNullOrEmpty(s.Id) || !seen.Add(s.Id)) continue;
							added++;
							if (Keep(s)) result.Add(s);
						}
					}
					// Stops on a page with no new ids, with no dates, or whose latest date does
					// not pass the cursor; e.g. with the cursor at 10:00, a latest start of 10:00
					// stops, and 12:00 moves the cursor to 12:00.
					if (added == 0 || !maxStart.HasValue || maxStart.Value <= cursor)
					{
						break;
					}
					cursor = maxStart.Value;
				}
			}
			// The list holds only kept sessions with unique, non-empty ids; pages counts every
			// request made, including the last one.
			return (result, pages);
		}

		/// <summary>
		/// Scarta le sessioni che iniziano prima di FromUtc e quelle fuori dalle serie configurate.
		/// </summary>
		private static bool Keep(GriiipSession s)
		{
			// A session with no start passes the date test and is judged on its series alone.
			if (s.Start.HasValue && s.Start.Value < FromUtc) return false;
			// A missing SeriesId becomes empty and so never matches.
			return SeriesIds.Contains(s.SeriesId ?? string.Empty);
		}

		/// <summary>
		/// Array alla radice oppure un array annidato in un wrapper: si prende il primo array trovato.
		/// </summary>
		private static IEnumerable<JsonElement> Items(JsonElement root)
		{
			if (root.ValueKind == JsonValueKind.Array) return root.EnumerateArray();
			if (root.ValueKind == JsonValueKind.Object)
				foreach (JsonProperty p in root.EnumerateObject())
					if (p.Value.ValueKind == JsonValueKind.Array) return p.Value.EnumerateArray();
			// Any other root, such as a string or null, yields no items.
			return Enumerable.Empty<JsonElement>();
		}

		private static string Str(JsonElement e, params string[] path)
		{
			foreach (string p in path)
			{
				// Returns empty when a step is missing or the current value is not an object, e.g.
				// the path series, name on an item whose series is null.
				if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(p, out e)) return string.Empty;
			}
			switch (e.ValueKind)
			{
				case JsonValueKind.String: return e.GetString() ?? string.Empty;
				case JsonValueKind.Null:
				case JsonValueKind.Undefined: return string.Empty;
				// Numbers, booleans, objects and arrays come back as raw JSON text, so a numeric
				// id 396 becomes "396" and matches SeriesIds.
				default: return e.GetRawText();
			}
		}

		private static string First(params string[] values)
		{
			// Serves the fallback chain of series, event series and season series; blank values
			// are skipped.
			return values.FirstOrDefault(v => !string.IsNullOrWhiteSpace(v)) ?? string.Empty;
		}

		private static DateTime? Date(string s)
		{
			// A time with no offset is taken as UTC, and one with an offset is converted to UTC;
			// empty or unparsable text gives null.
			return DateTime.TryParse(s, CultureInfo.InvariantCulture,
				DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out DateTime d) ? d : (DateTime?)null;
		}

		// UI -------------------------------------------------------------

		private static string Selected(ComboBoxItem c)
		{
			// No selection, as right after Items.Clear, reads as All.
			return (c.SelectedItem as string) ?? All;
		}

		/// <summary>Qualsiasi filtro cambiato dall'utente → ricalcola le cascate e la tabella.</summary>
		private void OnComboChanged()
		{
			// Returns while FillCombos itself is changing the indices.
			if (_filling) return;
			_selYear = Selected(_cmbYear);
			_selSeries = Selected(_cmbSeries);
			_selEvent = Selected(_cmbEvent);
			_selSession = Selected(_cmbSession);
			// All four are read before rebuilding, because a change at one level may drop the
			// selections below it.
			FillCombos();
		}

		/// <summary>
		/// Ricostruisce le 4 tendine in cascata (anno → serie → evento → sessione),
		/// poi la tabella col risultato filtrato.
		/// Ogni livello propone solo ciò che esiste nella selezione fatta sopra.
		/// Se la selezione precedente non ha più riscontro, ogni livello torna su "(tutti)".
		/// </summary>
		private void FillCombos()
		{
			List<GriiipSession> all = _cache ?? new List<GriiipSession>();
			_filling = true;
			try
			{
				// Scope is a lazy query; each Where reads the selection field set just above it,
				// and every SetItems call enumerates it again from the full list.
				IEnumerable<GriiipSession> scope = all;
				_selYear = SetItems(_cmbYear, scope.Select(s => s.Year), _selYear);
				if (_selYear != All) scope = scope.Where(s => s.Year == _selYear);
				_selSeries = SetItems(_cmbSeries, scope.Select(s => s.Series), _selSeries);
				if (_selSeries != All) scope = scope.Where(s => s.Series == _selSeries);
				// Events follow session start, with unknown starts last, not alphabetical order.
				_selEvent = SetItems(_cmbEvent, scope.OrderBy(s => s.Start ?? DateTime.MaxValue).Select(s => s.Event), _selEvent, false);
				if (_selEvent != All) scope = scope.Where(s => s.Event == _selEvent);
				_selSession = SetItems(_cmbSession, scope.OrderBy(s => s.Start ?? DateTime.MaxValue).Select(s => s.Name), _selSession, false);
				if (_selSession != All) scope = scope.Where(s => s.Name == _selSession);
				// The grid gets the sessions that pass all four filters.
				FillGrid(scope.ToList());
			}
			finally
			{
				// Reset in finally, so a throw in SetItems or FillGrid does not leave later user
				// changes ignored.
				_filling = false;
			}
		}

		/// <summary>
		/// Popola un ComboBoxItem con "(tutti)" + valori distinti in ordine alfabetico;
		/// torna sulla selezione precedente se ancora presente, altrimenti riparte da "(tutti)".
		/// </summary>
		/// <param name="sort">false = ordine di arrivo (eventi in ordine cronologico)</param>
		private static string SetItems(ComboBoxItem c, IEnumerable<string> values, string selected, bool sort = true)
		{
			// Empty strings are dropped, so sessions with no year, series, event or name appear
			// only under All.
			List<string> v = values.Where(x => !string.IsNullOrEmpty(x)).Distinct().ToList();
			if (sort) v.Sort(StringComparer.OrdinalIgnoreCase);
			c.Items.Clear();
			c.Items.Add(All);
			foreach (string s in v) c.Items.Add(s);
			// The index is looked up in v, and the combo entry sits one place later because All is
			// at index 0; e.g. v = [A, B] with B selected gives i = 1 and SelectedIndex 2.
			int i = v.IndexOf(selected);
			c.SelectedIndex = i >= 0 ? i + 1 : 0;
			// The returned value becomes the stored selection, so a vanished choice is forgotten
			// rather than kept for later.
			return i >= 0 ? selected : All;
		}

		/// <summary>Tabella delle sessioni filtrate in base alle tendine.</summary>
		private void FillGrid(List<GriiipSession> rows)
		{
			// A new table each time replaces the grid's previous binding and columns.
			DataTable t = new DataTable();
			t.Columns.Add("id", typeof(string)); t.Columns.Add("Sessione", typeof(string)); t.Columns.Add("Serie", typeof(string)); t.Columns.Add("Series id", typeof(string)); t.Columns.Add("Anno", typeof(string));
			// Rows follow session start, with unknown starts last.
			foreach (GriiipSession s in rows.OrderBy(x => x.Start ?? DateTime.MaxValue))
				t.Rows.Add(s.Id, s.Label, s.Series, s.SeriesId, s.Year);
			_grid.DataSource = t;
		}

		// --- IWorksheetControlInternal minimale ---
		public bool CanBeSavedInLayout { get { return true; } }
		public Guid ControlID { get { return _controlID; } }
		public bool IsAddedToProject { get; set; }
		public bool RenameAllowed { get { return true; } }
		public Control WorksheetControl { get { return this; } }
		public Icon WorksheetIcon { get { return null; } }

		public string WorksheetName
		{
			get { return Name; }
			set
			{
				// The event fires only on a real change, so setting the same name again raises
				// nothing.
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

		public bool CloseWorksheet()
		{
			return true;
		}

		public HHRibbonBar[] GetRibbonBars()
		{
			return null;
		}

		public RibbonBar[] GetRibbonBar()
		{
			// The control's single ribbon bar, with the four combos, Refresh and Log.
			return new[] { _ribbonBar };
		}

		public IProjectObject GetWorksheetProjectControl()
		{
			return null;
		}

		public void LoadFromXML(XmlElement parentXMLElement)
		{
			// Unknown element names are ignored, and a missing element leaves that selection as it
			// was.
			foreach (XmlElement xMLElement in parentXMLElement.ChildNodes)
			{
				switch (xMLElement.Name)
				{
					case "Year":
						_selYear = xMLElement.InnerText;
						break;
					case "Series":
						_selSeries = xMLElement.InnerText;
						break;
					case "Event":
						_selEvent = xMLElement.InnerText;
						break;
					case "Session":
						_selSession = xMLElement.InnerText;
						break;
				}
			}
			// With no list yet, the values wait in the fields and are applied by the FillCombos
			// call at the end of LoadAsync.
			if (_cache != null) FillCombos();
		}

		public void SaveToXML(XmlElement parentXMLElement)
		{
			static void Add(string name, string value, ref XmlElement parentXMLElement)
			{
				XmlElement xmlElement = parentXMLElement.OwnerDocument.CreateElement(name);
				xmlElement.InnerText = value ?? string.Empty;
				parentXMLElement.AppendChild(xmlElement);
			}
			// The stored values are the effective selections after FillCombos, with All for levels
			// that are not filtered.
			Add("Year", _selYear, ref parentXMLElement);
			Add("Series", _selSeries, ref parentXMLElement);
			Add("Event", _selEvent, ref parentXMLElement);
			Add("Session", _selSession, ref parentXMLElement);
		}
	}
}
