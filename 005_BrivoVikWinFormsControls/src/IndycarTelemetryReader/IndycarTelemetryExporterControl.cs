/*
 * Exports telemetry for the active session to PDS, Pi ASCII and CSV files, either once on a button
 * press or repeatedly on a timer. Session status messages received through ReceiveUIUpdateMessage
 * set the active session id and name, the time-of-day mode and, optionally, the timezone offset
 * used by the export. An export runs ExportGps on a BackgroundWorker while a modal progress form
 * blocks the UI. ExportGps reads the session's protocol id from the database and either builds Car
 * and Lap objects from lap and GPS tables or feeds stored raw messages through LogReader. Both
 * paths hand their results to every file writer chosen by the check boxes, and built cars stay in
 * _cachedCars between exports until a reset message clears them.
 */
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.DAL;
using BrivoVik.DAL.Entities;
using BrivoVik.Desktop.Definitions;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;
using BrivoVik.WinFormsControls.ProgressBars;
using BrivoVik.WinFormsControls.Workbook;
using MoreLinq;
using NLog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader
{
	public partial class IndycarTelemetryExporterControl : UserControl, IWorksheetControlInternal, IUIUpdateControl, INotifyPropertyChanged
	{	
		private static readonly ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
		/// <summary>
		/// These four flags raise no change notification. The constructor binds check boxes to
		/// them, and LoadFromXML and SaveToXML keep them in the layout rather than in application
		/// settings.
		/// </summary>
		public bool ExportPDS { get;  set; }
		public bool ExportCSV { get;  set; }
		public bool ExportPiASCII { get;  set; }
		public bool LinkLapsByTimeOfDay { get;  set; }

		/// <summary>
		/// Generated once per instance and returned by ControlID.
		/// </summary>
		private Guid _controlID = Guid.NewGuid();
		/// <summary>
		/// One-shot timer created disabled in the constructor. HandleTimerCallback re-arms it with
		/// a single due time after each run instead of using a period.
		/// </summary>
		private System.Threading.Timer _timer;
		/// <summary>
		/// True while auto export is on. btn_TimedExport_Click toggles it, and HandleTimerCallback
		/// checks it first, so a callback still queued after stopping does nothing.
		/// </summary>
		private bool _exportRunning;
		/// <summary>
		/// Copied from the latest session status in PaintControl. In HourMinSec mode, time-of-day
		/// lap linking adds the timezone offset to lap end times.
		/// </summary>
		private eSessionTimeOfDayMode _sessionTimeOfDayMode;
		
		public bool CanBeSavedInLayout { get { return true; } }

		public Guid ControlID { get { return _controlID; } }

		public event AddNewWorksheetEventHandler AddNewWorksheet;

		public event PropertyChangedEventHandler PropertyChanged;

		protected void OnPropertyChanged(string propertyName)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>
		/// Always reports false. The setter stores nothing and raises PropertyChanged only when it
		/// is given true.
		/// </summary>
		public bool IsAddedToProject
		{
			get { return false; }
			set
			{
				if (IsAddedToProject == value)
					return;
				OnPropertyChanged("IsAddedToProject");
			}
		}

		public bool RenameAllowed
		{
			get { return true; }
		}

		public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;
		public event WorksheetNameChangedEventHandler WorksheetNameChanged;

		public Control WorksheetControl
		{
			get { return this; }
		}

		public Icon WorksheetIcon
		{
			get { return null; }
		}

		/// <summary>
		/// Backed by Control.Name, and WorksheetNameChanged is raised only on a real change. The
		/// constructor sets Name directly, so the default name raises no event.
		/// </summary>
		public string WorksheetName
		{
			get { return Name; }
			set
			{
				if (value == Name)
					return;

				Name = value;
				WorksheetNameChanged?.Invoke(this, value);
			}
		}

		public IndycarTelemetryExporterControl()
		{
			InitializeComponent();

			Dock = DockStyle.Fill;

			Name = "Indycar Telemetry Exporter";

			// Bindings name their properties by string, so a renamed property must also be renamed
			// here. OnPropertyChanged pushes values set from code back into the bound controls.
			tb_BaseExportDirectory.DataBindings.Add("Text", this, "BaseExportDirectory", true, DataSourceUpdateMode.OnPropertyChanged);
			tb_TimezoneOffset.DataBindings.Add("Text", this, "IndycarTelemetryTimezoneOffset", true, DataSourceUpdateMode.OnPropertyChanged);
			// The offset box becomes read-only while the offset is taken from the feed, because
			// PaintControl overwrites it then.
			tb_TimezoneOffset.DataBindings.Add("ReadOnly", this, "TimeZoneOffsetFromFeed", true, DataSourceUpdateMode.OnPropertyChanged);
			cb_ExportPDS.DataBindings.Add("Checked", this, "ExportPDS", true, DataSourceUpdateMode.OnPropertyChanged);
			cb_ExportPiAscii.DataBindings.Add("Checked", this, "ExportPiASCII", true, DataSourceUpdateMode.OnPropertyChanged);
			cb_ExportCSV.DataBindings.Add("Checked", this, "ExportCSV", true, DataSourceUpdateMode.OnPropertyChanged);
			cb_OffsetFromFeed.DataBindings.Add("Checked", this, "TimeZoneOffsetFromFeed", true, DataSourceUpdateMode.OnPropertyChanged);
			chb_UseTimeOfDayToLinkLaps.DataBindings.Add("Checked", this, "LinkLapsByTimeOfDay", true, DataSourceUpdateMode.OnPropertyChanged);
			tb_interval.DataBindings.Add("Text", this, "TimerInterval", true, DataSourceUpdateMode.OnPropertyChanged);

			cmb_ExportSource.DisplayMember = "Item1";
			cmb_ExportSource.ValueMember = "Item2";
			// Each eTelemetrySource member becomes a tuple of its DisplayAttribute name and its
			// value. Item1 is shown and Item2 is bound to TelemetrySource, so every member is
			// expected to carry a DisplayAttribute.
			cmb_ExportSource.DataSource = Enum.GetValues(typeof(DataParsing.eTelemetrySource)).Cast<Enum>().Select(x => new Tuple<string, Enum>(x.GetAttribute<DisplayAttribute>().Name, x)).ToList();
			cmb_ExportSource.DataBindings.Add("SelectedValue", this, "TelemetrySource", true, DataSourceUpdateMode.OnPropertyChanged);

			btn_TimedExport.DataBindings.Add("Text", this, "ExportButtonCaption", true, DataSourceUpdateMode.OnPropertyChanged);

			// The timezone controls only matter when laps are linked by time of day, so they are
			// hidden otherwise.
			lbl_TimeZoneOffset.DataBindings.Add("Visible", this, "LinkLapsByTimeOfDay", true, DataSourceUpdateMode.OnPropertyChanged);
			tb_TimezoneOffset.DataBindings.Add("Visible", this, "LinkLapsByTimeOfDay", true, DataSourceUpdateMode.OnPropertyChanged);
			cb_OffsetFromFeed.DataBindings.Add("Visible", this, "LinkLapsByTimeOfDay", true, DataSourceUpdateMode.OnPropertyChanged);

			// Both the due time and the period are Infinite, so the timer does not fire until
			// HandleTimerCallback calls Change.
			_timer = new System.Threading.Timer(HandleTimerCallback, null, Timeout.Infinite, Timeout.Infinite);
		}


		/// <summary>
		/// This property, BaseExportDirectory and IndycarTelemetryTimezoneOffset live in
		/// application settings and are saved on every real change, so they persist apart from the
		/// layout XML. The equality check keeps a binding write-back of the same value from saving
		/// again.
		/// </summary>
		public DataParsing.eTelemetrySource TelemetrySource
		{
			get => Properties.Settings.Default.IndycarTelemetrySource;
			set
			{
				if (TelemetrySource == value)
					return;
				Properties.Settings.Default.IndycarTelemetrySource = value;
				Properties.Settings.Default.Save();
				OnPropertyChanged("TelemetrySource");
			}
		}

		public string BaseExportDirectory
		{
			get => Properties.Settings.Default.IndycarTelemetryBaseExportDirectory;
			set
			{
				if (string.Equals(BaseExportDirectory, value, StringComparison.Ordinal))
					return;
				Properties.Settings.Default.IndycarTelemetryBaseExportDirectory = value;
				Properties.Settings.Default.Save();
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("BaseExportDirectory"));
				OnPropertyChanged("BaseExportDirectory");
			}
		}

		public double IndycarTelemetryTimezoneOffset
		{
			get => Properties.Settings.Default.IndycarTelemetryTimezoneOffset;
			set
			{
				if (IndycarTelemetryTimezoneOffset == value)
					return;
				Properties.Settings.Default.IndycarTelemetryTimezoneOffset = value;
				Properties.Settings.Default.Save();
				OnPropertyChanged("IndycarTelemetryTimezoneOffset");
			}
		}

		/// <summary>
		/// Defaults to true, so the offset follows the feed until the check box or the layout turns
		/// this off.
		/// </summary>
		public bool TimeZoneOffsetFromFeed { get; set; } = true;

		/// <summary>
		/// Minutes between auto exports. HandleTimerCallback converts it to milliseconds, so 1
		/// gives 60000 ms.
		/// </summary>
		public int TimerInterval { get; set; } = 1;

		/// <summary>
		/// Bound to the auto export button text; btn_TimedExport_Click switches it between the
		/// start and stop captions.
		/// </summary>
		public string ExportButtonCaption
		{
			get => _exportButtonCaption;
			set
			{
				if (string.Equals(_exportButtonCaption, value, StringComparison.Ordinal))
					return;
				_exportButtonCaption = value;
				OnPropertyChanged("ExportButtonCaption");
			}
		}

		public RibbonBar[] GetRibbonBar()
		{
			return null;
		}

		public HHRibbonBar[] GetRibbonBars()
		{
			return null;
		}

		public bool CloseWorksheet()
		{
			return true;
		}

		public IProjectObject GetWorksheetProjectControl()
		{
			return null;
		}

		/// <summary>
		/// Reads child elements by name and ignores unknown names. A value that bool.Parse or
		/// int.Parse cannot read throws out of this method.
		/// </summary>
		public void LoadFromXML(XmlElement parentXMLElement)
		{
			foreach (XmlElement element in parentXMLElement.ChildNodes)
			{
				switch (element.Name)
				{
					case "ExportPDS":
						ExportPDS = bool.Parse(element.InnerText);
						break;
					case "ExportCSV":
						ExportCSV = bool.Parse(element.InnerText);
						break;
					case "ExportPiASCII":
						ExportPiASCII = bool.Parse(element.InnerText);
						break;
					case "TimeZoneOffsetFromFeed":
						TimeZoneOffsetFromFeed = bool.Parse(element.InnerText);
						break;
					case "TimerInterval":
						TimerInterval = int.Parse(element.InnerText);
						break;
					case "LinkLapsByTimeOfDay":
						LinkLapsByTimeOfDay = bool.Parse(element.InnerText);
						break;
				}
			}
		}

		/// <summary>
		/// Writes the same element names that LoadFromXML looks for, so the two must be kept in
		/// step.
		/// </summary>
		public void SaveToXML(XmlElement parentXMLElement)
		{
			XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ExportPDS", ExportPDS.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ExportCSV", ExportCSV.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ExportPiASCII", ExportPiASCII.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "TimeZoneOffsetFromFeed", TimeZoneOffsetFromFeed.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "TimerInterval", TimerInterval.ToStringInvariant(), parentXMLElement);
			XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "LinkLapsByTimeOfDay", LinkLapsByTimeOfDay.ToStringInvariant(), parentXMLElement);
		}

		public bool RunsInUIThread
		{
			get { return true; }
		}

		public bool UseBulkInitialization
		{
			get { return true; }
		}

		public bool RequiresPaint
		{
			get { return true; }
		}

		public bool ReinitializationFlag
		{
			get { return _reinitializationFlag; }
			set
			{
				if (_reinitializationFlag == value)
					return;
				_reinitializationFlag = value;
				OnPropertyChanged("ReinitializationFlag");
			}
		}

		Dictionary<string, Car> _cachedCars = new Dictionary<string, Car>();
		private string _exportButtonCaption = "Start Auto Export";
		private Guid _activeSessionId = Guid.Empty;
		private string _activeSessionName;
		private ContinuousProgressForm _waitingForm;
		private bool _reinitializationFlag;

		/// <summary>
		/// A bulk refresh is unpacked, and each inner message is handled with allowRefresh false.
		/// Any other message is handled on its own with allowRefresh true.
		/// </summary>
		public void ReceiveUIUpdateMessage(IUIUpdateMessage updateMessage)
		{
			BulkRefreshDataUIUpdateMessage bulkUIUpdateMessage = updateMessage as BulkRefreshDataUIUpdateMessage;
			if (bulkUIUpdateMessage != null)
			{
				foreach (IUIUpdateMessage sessionUIUpdateMessage in bulkUIUpdateMessage.ListOfUIUpdateMessages)
					HandleUIUpdateMessage(sessionUIUpdateMessage, false);
			}
			else
			{
				HandleUIUpdateMessage(updateMessage, true);
			}
		}

		public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
		{
			return null;
		}

		public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
		{
			return null;
		}

		/// <summary>
		/// A UTCOffset of double.MaxValue means no offset was sent, so the stored offset is kept.
		/// The sign is dropped: -5 is stored as 5.
		/// </summary>
		public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
		{
			if (TimeZoneOffsetFromFeed && aSessionUIUpdateMessage.UTCOffset != double.MaxValue)
			{
				IndycarTelemetryTimezoneOffset = Math.Abs(aSessionUIUpdateMessage.UTCOffset);
			}

			_sessionTimeOfDayMode = aSessionUIUpdateMessage.SessionTimeOfDayMode;
		}

		public DatabaseRequest[] GetDatabaseRequests()
		{
			return null;
		}

		public List<IUIDbMessage> GetDatabaseMessages()
		{
			return null;
		}

		protected virtual void HandleUIUpdateMessage(IUIUpdateMessage message, bool allowRefresh)
		{
			if (message is SessionStatusUIUpdateMessage sessionStatusUIUpdateMessage) HandleSessionStatusUIUpdateMessage(sessionStatusUIUpdateMessage);
			// Clearing the car cache makes the next export rebuild every car and lap from the
			// database.
			if (message is ResetUIUpdateMessage) _cachedCars.Clear();
		}

		/// <summary>
		/// Only remembers the id and name. Each export looks the session up again by this id.
		/// </summary>
		private void HandleSessionStatusUIUpdateMessage(SessionStatusUIUpdateMessage sessionStatusUIUpdateMessage)
		{
			_activeSessionId = sessionStatusUIUpdateMessage.SessionID;
			_activeSessionName = sessionStatusUIUpdateMessage.UserAppliedSessionName;
		}

		/// <summary>
		/// Runs on the BackgroundWorker thread. It fails when the session id is missing from the
		/// database or when anything throws, including SingleOrDefault finding more than one row. A
		/// protocol id that matches neither branch exports nothing and still reports success.
		/// </summary>
		private ExportGpsResult ExportGps()
		{
			try
			{
				string protocolId;

				using (IBrivoVikContext context = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local))
				{
					var session = context.SessionTables.SingleOrDefault(x => x.ID == _activeSessionId.ToString());
					if (session == null)
					{
						return new ExportGpsResult
						{
							Success = false,
							Message = "Active session could not be found in the database"
						};
					}

					protocolId = session.SessionProtocolID;
				}

				// The protocol id picks the processing path: one branch rebuilds laps and GPS
				// points from tables, the other replays raw messages.
				if (protocolId == "17bd7417-cb27-4b2f-be73-9adfcf6ebbfb") ProcessRISTelemetry();
				if (protocolId == "55259fe3-6817-4592-ac04-06fcd32182e2") ProcessMultiLoopTelemetry();

			}
			catch (Exception ex)
			{
				_logger.Error(ex, "{5DDB123F-39C0-4D2F-A493-182A93CCFA89}", "Failed to export telem data");
				return new ExportGpsResult
				{
					Success = false,
					Message = "Telemetry export failed"
				};
			}

			return new ExportGpsResult
			{
				Success = true
			};
		}

		/// <summary>
		/// Builds or extends a Car for each competitor in the session and adds laps not yet cached.
		/// It attaches filtered GPS points to them as TelemetryRecords, then post-processes all
		/// cached cars and hands them to each writer.
		/// </summary>
		private void ProcessRISTelemetry()
		{
			var fileWriters = GetFileWriters();
			if (!fileWriters.Any())
			{
				return;
			}

			using (IBrivoVikContext context = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local))
			{
				// Ordering by ID keeps the cars in a stable order across exports.
				var competitorTables = context.CompetitorTables.Where(x => x.SessionID == _activeSessionId.ToString()).OrderBy(x => x.ID);

				// Stints are loaded once per export and shared by all cars, keyed by the stint id
				// string.
				var stintCache = new Dictionary<string, BrivoVik.DAL.Entities.Stint>();

				foreach (var car in competitorTables)
				{
					var lastParseTime = Clock.Now();
					// Each car has its own try, so an error is logged and the remaining cars are
					// still processed.
					try
					{
						Car c;
						if (_cachedCars.ContainsKey(car.ID))
						{
							c = _cachedCars[car.ID];
						}
						else
						{
							c = new Car(car.ID);
							_cachedCars[car.ID] = c;
						}

						var driver =
							context.DriverTables.FirstOrDefault(x => x.CarID == car.ID && x.SessionID == _activeSessionId.ToString());
						if (driver != null)
						{
							c.DriverName = driver.LastName;
						}
						else
						{
							c.DriverName = "Unknown";
						}

						var laps = context.LapTables
							.Where(x => x.SessionID == _activeSessionId.ToString() && x.CarID == car.ID)
							.OrderBy(x => x.ElapsedTime);
				
						foreach (var lap in laps)
						{
							if (lap.Laptime == -1) continue; //Timed out

							// Laps cached by an earlier export are skipped, so repeated auto
							// exports only add new laps.
							if (c.Laps.Any(y => y.DbLapId == lap.LapID))
							{
								continue;
							}

							if (!stintCache.ContainsKey(lap.StintID.ToString()))
							{
								// Single throws when the stint row is missing or duplicated, which
								// ends this car's processing through the catch below.
								var s = context.Stints.Single(x => x.StintID == lap.StintID.ToString());
								stintCache.Add(s.StintID, s);
							}

							var stint = stintCache[lap.StintID.ToString()];

							// StintLapNumber counts from the stint's starting lap: lap 25 in a
							// stint starting at lap 20 gives 5.
							Lap l = new Lap(TimeSpan.FromSeconds(0), stint.StintNumber)
							{
								StintLapNumber = lap.LapNumber.Value - stint.StartingLap,
								EndLapTime = TimeSpan.FromSeconds(lap.Laptime),
								StintNumber = stint.StintNumber,
								Number = lap.LapNumber.Value,
								DbLapId = lap.LapID,
							};
							// The lap is added before its points are fetched. A lap with no points
							// therefore stays cached without records and is not revisited by later
							// exports.
							c.Laps.Add(l);

							//***Get GPS Points***//
							int xdsValid = 2;
							// A point passes the filter when the bit with value 2 is set in
							// Validity or when Validity is -1. For example, 3 and 6 pass, while 1
							// and 4 do not.
							List<CarTrackGpsPoint> points;
							if (LinkLapsByTimeOfDay)
							{
								int year = 1970;

								// A missing TimeOfDay is passed as -1. In HourMinSec mode, the
								// offset hours are then added to the converted end time.
								var lapEndTime = year.GetDateTimeFromUnixTimestampMillisecond(lap.TimeOfDay ?? -1);
								if (_sessionTimeOfDayMode == eSessionTimeOfDayMode.HourMinSec) lapEndTime = lapEndTime.AddHours(IndycarTelemetryTimezoneOffset); //Apply the timezone offset
								// The window is open at both ends. For a 40 s lap ending at
								// 12:00:40, only points strictly between 12:00:00 and 12:00:40 are
								// taken.
								var lapStartTime = lapEndTime.AddSeconds(-lap.Laptime);
								points = context.CarTrackGpsPoints
									.Where(x => x.CarId == car.ID && x.SessionId == _activeSessionId.ToString() && x.ReceivedTime > lapStartTime && x.ReceivedTime < lapEndTime && ((x.Validity & xdsValid) == xdsValid || x.Validity == -1))
									.OrderBy(x => x.ReceivedTime)
									.ToList();
							}
							else
							{
								// Without time-of-day linking, points are matched by their stored
								// LapID.
								points = context.CarTrackGpsPoints
									.Where(x => x.LapID == lap.LapID && ((x.Validity & xdsValid) == xdsValid || x.Validity == -1))
									.OrderBy(x => x.ReceivedTime)
									.ToList();
							}

							// A lap with no usable points gets no records, and the next lap is
							// tried.
							if (points.Count == 0) continue;

							// Record time is the offset from the first point plus the session time
							// at lap start. With ElapsedTime 1000 and Laptime 40 the lap starts at
							// 960, so a point 2.5 s after the first gets 962.5 s.
							var lapStartEpoc = points.First().ReceivedTime;
							var elapsedSessionTimeLapStart = lap.ElapsedTime - lap.Laptime;

							foreach (var p in points)
							{
								// OtherData holds JSON for the remaining channels. JSON that
								// cannot be read throws and ends this car's processing.
								var otherData = JsonSerializer.Deserialize<IndyCarLapOtherData>(p.OtherData);

								// Speed is divided by 0.44704, so 44.704 becomes 100.
								TelemetryRecord tr = new TelemetryRecord(c.Number, TimeSpan.FromSeconds((p.ReceivedTime - lapStartEpoc).TotalSeconds + elapsedSessionTimeLapStart.Value), p.Speed/0.44704, otherData.RPM, otherData.Gear, otherData.Throttle, otherData.Brake, otherData.Steering, otherData.PctRemain, otherData.DeployActive, otherData.RegenActive, "L");
								tr.ElapsedLapTime = p.ReceivedTime - lapStartEpoc;
								l.TelemetryRecords.Add(tr);
							}	
						}
					}
					catch (Exception ex)
					{
						_logger.Error(ex, "{B4992007-6B72-4D1B-9DF9-36EC407F1DE2}", "Error processing telemetry data for car " + car.ID);
					}
				}

				// Post-processing covers every cached car, not just cars changed in this export,
				// and each writer then receives the whole cache.
				Parser.PostProcessCars(_cachedCars, eTelemetrySource.L);

				foreach (var fw in fileWriters)
				{
					fw.WriteFile(_cachedCars);
				}
			}
		}

		class SFCrossingRecords
		{
			public double TimeOfDay { get; set; }
			public bool IsInPits { get; set; }
		}

		/// <summary>
		/// Replays the session's stored raw message strings through a LogReader for the selected
		/// source, once per writer.
		/// </summary>
		private void ProcessMultiLoopTelemetry()
		{
			var fileWriters = GetFileWriters();
			if (!fileWriters.Any())
			{
				return;
			}

			using (IBrivoVikContext context = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local))
			{
				// The messages are ordered by ReceiveTime. payloads is a deferred query, so each
				// ProcessFile call that enumerates it reads the rows again.
				var payloads = context
					.RawMessagesTables
					.Where(x => x.SessionID == _activeSessionId.ToString())
					.OrderBy(x => x.ReceiveTime)
					.Select(x => x.MessageString);

				var parser = new LogReader(TelemetrySource);
				
				foreach (var fileWriter in fileWriters)
				{
					parser.ProcessFile(payloads, fileWriter);
				}
			}
		}

		/// <summary>
		/// Creates one writer per checked format, in the order PDS, Pi ASCII, CSV, each using
		/// BaseExportDirectory and the active session name. An empty list makes both processing
		/// paths return before opening the database.
		/// </summary>
		private List<IFileWriter> GetFileWriters()
		{
			var fileWriters = new List<IFileWriter>();

			if (ExportPDS)
			{
				fileWriters.Add(new PiPdsWriter("", BaseExportDirectory, _activeSessionName, eCsvFileExportTypes.OneFilePerCarPerLap, TelemetrySource, false));
			}
			
			if (ExportPiASCII)
			{
				fileWriters.Add(new PiTxtWriter("", BaseExportDirectory, _activeSessionName));
			}

			if (ExportCSV)
			{
				fileWriters.Add(new CsvWriter(eCsvFileExportTypes.OneFilePerCarPerLap, BaseExportDirectory, _activeSessionName, TelemetrySource));
			}

			return fileWriters;
		}

		/// <summary>
		/// A manual export needs an activated session; otherwise the user is told and nothing runs.
		/// </summary>
		private void btn_Export_Click(object sender, EventArgs e)
		{
			if (_activeSessionId == Guid.Empty)
			{
				MessageBox.Show("No session activated.  Please activate a session to export the data.", "Export GPS", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			RunExporter();
		}

		/// <summary>
		/// Starting runs an export at once through HandleTimerCallback, which then arms the timer.
		/// Stopping disables the timer.
		/// </summary>
		private void btn_TimedExport_Click(object sender, EventArgs e)
		{
			_exportRunning = !_exportRunning;

			if (_exportRunning)
			{
				ExportButtonCaption = "Stop Auto Export";
				HandleTimerCallback(null);
			}
			else
			{
				ExportButtonCaption = "Start Auto Export";
				_timer.Change(Timeout.Infinite, Timeout.Infinite);
			}
		}

		/// <summary>
		/// The finally block schedules the next call TimerInterval minutes later, whether the run
		/// succeeded or not. The _waitingForm check skips the run while another export's progress
		/// form is open, but the timer is still re-armed.
		/// </summary>
		private void HandleTimerCallback(object state)
		{
			if (!_exportRunning) return;
			// Timer callbacks arrive on a thread-pool thread; the export shows forms, so it runs on the UI thread.
			if (InvokeRequired)
			{
				BeginInvoke((Action)(() => HandleTimerCallback(state)));
				return;
			}
			try
			{
				if (_activeSessionId != Guid.Empty && _waitingForm == null)
				{
					RunExporter();
				}
			}
			catch (Exception)
			{
				//Continue on failure
			}
			finally
			{
				_timer.Change(TimerInterval * 60 * 1000, Timeout.Infinite);
			}
		}

		/// <summary>
		/// RunWorkerAsync must come before ShowDialog, because ShowDialog blocks this caller until
		/// Bg_RunWorkerCompleted closes the form. The completed handler runs on the UI thread
		/// through the dialog's message loop.
		/// </summary>
		private void RunExporter()
		{
			BackgroundWorker bg = new BackgroundWorker();
			bg.RunWorkerCompleted += Bg_RunWorkerCompleted;
			bg.DoWork += Bg_DoWork;
			_waitingForm = new ContinuousProgressForm("Exporting telemetry files");
			bg.RunWorkerAsync();
			_waitingForm.ShowDialog();
		}

		/// <summary>
		/// Clears _waitingForm so HandleTimerCallback can start the next run. It then shows the
		/// failure message from ExportGps, if there is one.
		/// </summary>
		private void Bg_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			_waitingForm.Close();
			_waitingForm.Dispose();
			_waitingForm = null;

			var result = (ExportGpsResult) e.Result;

			if (!result.Success)
			{
				MessageBox.Show(result.Message, "Export GPS", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		private void Bg_DoWork(object sender, DoWorkEventArgs e)
		{
			e.Result = ExportGps();
		}

		/// <summary>
		/// Opens the folder picker at the current directory. Cancelling leaves BaseExportDirectory
		/// unchanged, while OK saves the new path to settings through the property.
		/// </summary>
		private void button1_Click(object sender, EventArgs e)
		{
			using (FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog { SelectedPath = BaseExportDirectory })
			{
				if (folderBrowserDialog.ShowDialog() == DialogResult.OK)
				{
					BaseExportDirectory = folderBrowserDialog.SelectedPath;
				}
			}
		}

		/// <summary>
		/// Shape of the JSON in each GPS point's OtherData, read with System.Text.Json defaults.
		/// Property names must therefore match the JSON keys exactly, including case.
		/// </summary>
		private class IndyCarLapOtherData
		{
			public int RPM { get; set; }
			public int Gear { get; set; }
			public double Brake { get; set; }
			public double Throttle { get; set; }
			public double Steering { get; set; }
			public double? PctRemain { get; set; }
			public int? DeployActive { get; set; }
			public int? RegenActive { get; set; }

		}

		/// <summary>
		/// Carries the outcome of ExportGps to Bg_RunWorkerCompleted through e.Result; Message is
		/// set only on failure.
		/// </summary>
		private class ExportGpsResult
		{
			public bool Success { get; set; }
			public string Message { get; set; }
		}
	}
}
