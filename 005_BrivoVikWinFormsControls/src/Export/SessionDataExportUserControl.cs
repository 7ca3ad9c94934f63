/*
 * A worksheet control that collects session data from UI update messages and exports it to JSON on
 * demand. Incoming messages are handed to a message processor, by default one built over the same
 * repository the export reads. Whenever the processor raises StatisticsUpdated, the status label
 * is redrawn from repository counts. Clicking export works through these steps in order: resolve
 * the path, disable the controls, append message statistics to a temp log, build a
 * SessionDataExport from the repository, and pass it to the export service. Success or failure is
 * then reported in a desktop alert, and a failure also writes a debug log. The remaining members
 * answer the worksheet interfaces with fixed values or empty bodies.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.WinFormsControls.Export.Constants;
using BrivoVik.WinFormsControls.Export.Interfaces;
using BrivoVik.WinFormsControls.Export.Services;
using BrivoVik.WinFormsControls.Workbook;
using ProjectFramework = BeldeVel.ProjectFramework.Definitions;

namespace BrivoVik.WinFormsControls.Export
{
    /// <summary>
    /// Worksheet control to make a JSON style of all data sessions to be readily shared.
    /// </summary>
    public partial class SessionDataExportUserControl: UserControl, IWorksheetControlInternal, IUIUpdateControl
    {
        #region Private Members

        private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        /// <summary>
        /// Created once per instance. Database requests carry it as the control's identity, and it
        /// is exposed as ControlID.
        /// </summary>
        private readonly Guid _controlID = Guid.NewGuid();
        /// <summary>
        /// Stays empty until Browse sets it or ValidateExportPath copies it from the path label.
        /// </summary>
        private string _exportFilePath = "";
        /// <summary>
        /// One file per control instance in the temp folder, named with the construction time to
        /// the second.
        /// </summary>
        private readonly string _messageLogFilePath;
        private readonly ISessionDataRepository _repository;
        private readonly IExportService _exportService;
        private readonly IMessageProcessor _messageProcessor;

        #endregion

        #region Construction/Destruction

        /// <summary>
        /// Uses a new repository and export service. The message processor and exception logger
        /// fall back to defaults in the main constructor.
        /// </summary>
        public SessionDataExportUserControl(): this(new SessionDataRepository(), new ExportService())
        {
        }

        public SessionDataExportUserControl(
            ISessionDataRepository repository,
            IExportService exportService,
            IMessageProcessor? messageProcessor = null,
            IExportExceptionLogger? exceptionLogger = null)
        {
            _repository = repository ?? throw new ArgumentNullException(nameof(repository));
            _exportService = exportService ?? throw new ArgumentNullException(nameof(exportService));

            // The default logger writes to the file under local application data.
            var effectiveExceptionLogger = exceptionLogger ?? new ExportExceptionLogger();
            // The default processor receives the same repository instance that BuildExportData and
            // UpdateStatusLabel read from.
            _messageProcessor = messageProcessor ?? new MessageProcessor(_repository, effectiveExceptionLogger);

            // Must run before WireUpEventHandlers, which attaches to the buttons created here.
            InitializeComponent();
            InitializeControl();

            _messageLogFilePath = Path.Combine(Path.GetTempPath(), $"SessionExport_Messages_{DateTime.Now:yyyyMMdd_HHmmss}.log");

            WireUpEventHandlers();
            // Subscribed last. The Dispose override unsubscribes, which matters when an injected
            // processor outlives this control.
            _messageProcessor.StatisticsUpdated += OnMessageStatisticsUpdated;
        }

        /// <summary>
        /// Initializes control properties
        /// </summary>
        private void InitializeControl()
        {
            Dock = DockStyle.Fill;
            // Name also backs WorksheetName, so this becomes the initial worksheet title.
            Name = "Session Data Export";
        }

        /// <summary>
        /// Wire up event handlers for UI controls
        /// </summary>
        private void WireUpEventHandlers()
        {
            btn_ExportJSON.Click += OnExportJsonClicked;
            btn_BrowseFilePath.Click += OnBrowseFilePathClicked;
        }

        private void OnBrowseFilePathClicked(object sender, EventArgs e)
        {
            var filePath = FileHelperFunctionsWinForms.GetSaveFilePath(
                "JSON File (*.json)|*.json",
                ".json",
                string.Empty,
                true,
                "session_export");

            // An empty or null result, such as a cancelled dialog, leaves the current path
            // unchanged.
            if (!string.IsNullOrEmpty(filePath))
            {
                _exportFilePath = filePath;
                txt_FilePath.Text = filePath;
            }
        }

        /// <summary>
        /// An event handler has to be async void. Its exceptions are caught here so they do not
        /// reach the message loop.
        /// </summary>
        private async void OnExportJsonClicked(object? sender, EventArgs e)
        {
            // A missing path shows its own alert. A false result from the export service stops the
            // export without one.
            if (!ValidateExportPath())
            {
                return;
            }

            try
            {
                await PerformExportAsync();
            }
            catch (Exception ex)
            {
                // Receives every exception from PerformExportAsync, including a failed
                // ExportResult turned into an exception.
                await HandleExportErrorAsync(ex);
            }
        }

        private void OnMessageStatisticsUpdated(object? sender, MessageStatisticsEventArgs e)
        {
            // May be raised off the UI thread. UpdateStatusLabel marshals itself.
            UpdateStatusLabel();
        }

        #endregion

        #region Export Methods

        private async Task PerformExportAsync()
        {
            // The controls stay disabled for the whole export so a second click cannot start an
            // overlapping one. The finally block re-enables them even when the export fails.
            SetUIEnabled(false);

            try
            {
                // Runs before the export, and its own errors are swallowed, so it never blocks the
                // export.
                await LogMessageStatisticsAsync();

                // Built from whatever the repository holds at this moment.
                var exportData = BuildExportData();
                var result = await _exportService.ExportToFileAsync(exportData, _exportFilePath);

                if (result.Success)
                {
                    // The returned path includes any ".json" added by the service.
                    HandleExportSuccess(result.ExportedFilePath!);
                }
                else
                {
                    // Turns a failure result into an exception so every failure goes through
                    // HandleExportErrorAsync. The service's exception, if any, becomes the inner
                    // exception.
                    throw new InvalidOperationException(result.ErrorMessage, result.Exception);
                }
            }
            finally
            {
                SetUIEnabled(true);
            }
        }

        private SessionDataExport BuildExportData()
        {
            var carExports = Helpers.SessionDataBuilder.BuildCarExports(_repository.GetAllCars());
            var categoryExports = Helpers.SessionDataBuilder.BuildCategoryExports(_repository.GetAllCategories());
            var bestOverallExport = Helpers.SessionDataBuilder.CreateBestOverallExport(_repository.GetBestOverallData());
            var flagSegmentExports = Helpers.SessionDataBuilder.CreateFlagSegmentExports(_repository.GetAllFlagSegments());

            // The argument order must match the SessionDataExport constructor.
            return new SessionDataExport(
                _repository.GetXBestCount(),
                _repository.GetXPercentPercentage(),
                carExports,
                categoryExports,
                bestOverallExport,
                flagSegmentExports);
        }

        #endregion

        #region UI Helper Methods

        private void SetUIEnabled(bool enabled)
        {
            if (InvokeRequired)
            {
                // Invoke blocks the caller until the UI thread runs the same method again. By then
                // InvokeRequired is false and the method goes straight to the update.
                Invoke(new Action(() => SetUIEnabled(enabled)));
                return;
            }

            btn_ExportJSON.Enabled = enabled;
            btn_BrowseFilePath.Enabled = enabled;
            txt_FilePath.Enabled = enabled;
        }

        private void UpdateStatusLabel()
        {
            if (InvokeRequired)
            {
                Invoke(new Action(UpdateStatusLabel));
                return;
            }

            // Counts are read fresh from the repository on every update, not accumulated here.
            if (lbl_Status != null)
            {
                var carCount = _repository.GetCarCount();
                var lapCount = _repository.GetTotalLapCount();
                var stintCount = _repository.GetTotalStintCount();
                var segmentCount = _repository.GetFlagSegmentCount();

                lbl_Status.Text = $"Cars: {carCount} | Laps: {lapCount} | Stints: {stintCount} | Flag Segments: {segmentCount}";
            }
        }

        private bool ValidateExportPath()
        {
            // Falls back to the label text when Browse has not set a path.
            if (string.IsNullOrEmpty(_exportFilePath) && !string.IsNullOrEmpty(txt_FilePath.Text))
            {
                _exportFilePath = txt_FilePath.Text;
            }

            if (string.IsNullOrEmpty(_exportFilePath))
            {
                ShowUserMessage("Please select an export file path first.", eDesktopAlertColor.Red);
                return false;
            }

            // The service creates a missing directory as part of this check.
            return _exportService.ValidateExportPath(_exportFilePath);
        }

        private void HandleExportSuccess(string filePath)
        {
            var successMessage = $"Session data exported successfully to: {filePath}";
            ShowUserMessage(successMessage, eDesktopAlertColor.Green);
        }

        private async Task HandleExportErrorAsync(Exception ex)
        {
            _logger.Error(ex, ExportConstants.ExportErrorLogId, "Error exporting session data to JSON");

            var errorMessage = "Error exporting session data: " + ex.Message;
            ShowUserMessage(errorMessage, eDesktopAlertColor.Red);

            // Uses the path without the ".json" that the service may add. So "C:\x\run" gives
            // "C:\x\_debug_log_run.txt", while the export itself went to "run.json".
            await _exportService.WriteDebugLogAsync(ex, _exportFilePath);
        }

        private void ShowUserMessage(string message, eDesktopAlertColor color)
        {
            if (InvokeRequired)
            {
                Invoke(new Action(() => ShowUserMessage(message, color)));
                return;
            }

            // A DotNetBar desktop alert shown at the bottom right.
            DesktopAlert.Show(message, color, eAlertPosition.BottomRight);
        }

        /// <summary>
        /// Logs message processing statistics to a file
        /// </summary>
        private async Task LogMessageStatisticsAsync()
        {
            // Errors are only logged, so the export continues.
            try
            {
                var stats = _messageProcessor.GetMessageStatistics();
                var timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");

                var logContent = $"Message processing summary at {timestamp}" + Environment.NewLine;
                foreach (var stat in stats)
                {
                    // Each statistic adds one "key: value" line.
                    logContent += $"{stat.Key}: {stat.Value}{Environment.NewLine}";
                }

                // The trailing newline leaves a blank line between summaries from successive
                // exports.
                await File.AppendAllTextAsync(_messageLogFilePath, logContent + Environment.NewLine);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "Failed to log message statistics");
            }
        }

        #endregion

        #region IUIUpdateControl

        /// <summary>
        /// Handler for UI Update Message, passes the message on to the message processor
        /// </summary>
        /// <param name="anUpdateMessage"></param>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage? anUpdateMessage)
        {
            // A null message is ignored.
            if (anUpdateMessage == null) return;

            try
            {
                // A bulk message is unpacked and its inner list processed in one call. Any other
                // message is processed on its own.
                if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulkMessage)
                {
                    _messageProcessor.ProcessBulkMessages(bulkMessage.ListOfUIUpdateMessages);
                }
                else
                {
                    _messageProcessor.ProcessMessage(anUpdateMessage);
                }
            }
            catch (Exception ex)
            {
                // Processing errors are logged with the message type name and swallowed, so they
                // never reach the sender.
                _logger.Error(ex, "Error processing UI update message: {MessageType}", anUpdateMessage.GetType().Name);
            }
        }

        /// <summary>
        /// Nothing is painted, which matches RequiresPaint returning false.
        /// </summary>
        public void PaintControl(SessionStatusUIUpdateMessage? aSessionUIUpdateMessage, bool aFlashFlag)
        {
        }

        public bool CanBeSavedInLayout { get { return true; } }

        /// <summary>
        /// ID of the control, must be set on construction and is fixed thereafter, like a name or index value
        /// </summary>
        public Guid ControlID { get { return _controlID; } }

        public bool IsAddedToProject { get; set; } = false;

        public bool ReinitializationFlag { get; set; } = false;

        public bool RenameAllowed { get { return true; } }

        public bool RequiresPaint { get { return false; } }

        public bool RunsInUIThread { get { return true; } }

        public bool UseBulkInitialization { get { return true; } }

        public Control WorksheetControl { get { return this; } }

        public Icon WorksheetIcon { get { return WinFormsControls.Properties.Resources.BasicGraphControl; } }

        public string WorksheetName
        {
            get
            {
                return Name;
            }
            set
            {
                // Returning early on an unchanged name avoids raising WorksheetNameChanged
                // needlessly.
                if (Name == value)
                {
                    return;
                }
                Name = value;
                if (WorksheetNameChanged != null)
                {
                    WorksheetNameChanged(this, value);
                }
            }
        }

        #endregion

        #region IWorksheetControl

        /// <summary>
        /// This control broadcasts no messages of its own.
        /// </summary>
        public List<IUIUpdateMessage>? BroadcastUIUpdateMessages()
        {
            return null;
        }

        /// <summary>
        /// Called when the user tries to perform the close action, should return false if the control
        /// decides it doesn't want to let itself be closed
        /// </summary>
        /// <returns></returns>
        public bool CloseWorksheet()
        {
            // The control always allows itself to be closed.
            return true;
        }

#pragma warning disable CS0067
        public event AddNewWorksheetEventHandler? AddNewWorksheet;
#pragma warning restore CS0067

        public List<IUIDbMessage>? GetDatabaseMessages()
        {
            return null;
        }

        public DatabaseRequest[]? GetDatabaseRequests()
        {
            // Every request carries _controlID. The numeric-tag request lists the IDString of each
            // entry in Globals.LAP_NUMERIC_TAG_INFOS.
            return [
                new DatabaseRequest(eDatabaseRequestType.GetAllCars, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.GetAllSessions, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.GetAllMeasurementSystems, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.GetAllCategories, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.GetAllNumericTags, [..Globals.LAP_NUMERIC_TAG_INFOS.Select(x => x.IDString)], _controlID),
            ];
        }

        public List<IUIUpdateMessage>? GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        public RibbonBar[]? GetRibbonBar()
        {
            // Hands the ribbon bar holding the export button to the host.
            return [ribbonBar1];
        }

        public HHRibbonBar[]? GetRibbonBars()
        {
            return null;
        }

        public ProjectFramework.IProjectObject? GetWorksheetProjectControl()
        {
            return null;
        }

        /// <summary>
        /// Nothing is saved to the layout, so the export path is not kept between loads.
        /// </summary>
        public void SaveToXML(System.Xml.XmlElement parentXMLElement)
        {
        }

        public void LoadFromXML(System.Xml.XmlElement parentXMLElement)
        {
        }
#pragma warning disable CS0067
        /// <summary>
        /// The close button was clicked on the worksheet control
        /// </summary>
        public event RequestCloseWorksheetEventHandler? RequestCloseWorksheet;

        /// <summary>
        /// Raised by the WorksheetName setter whenever the name actually changes.
        /// </summary>
        public event WorksheetNameChangedEventHandler? WorksheetNameChanged;
#pragma warning restore CS0067
        #endregion
    }
}
