/*
 * Writes a SessionDataExport to a JSON file, and on request writes a debug text file next to it.
 * ExportToFileAsync checks its inputs, adds ".json" through PrepareExportPath, creates the target
 * directory through ValidateExportPath, serializes on a thread-pool thread and writes the text.
 * Every failure is returned as an ExportResult rather than thrown. WriteDebugLogAsync is called
 * separately by the caller once it holds an exception and the export path. It writes a file beside
 * the export and only logs its own errors.
 */
using System;
using System.IO;
using System.Text.Json;
using System.Threading.Tasks;
using BeldeVel.Core.NETStandard.Logging;
using BrivoVik.WinFormsControls.Export.Constants;
using BrivoVik.WinFormsControls.Export.Helpers;
using BrivoVik.WinFormsControls.Export.Interfaces;

namespace BrivoVik.WinFormsControls.Export.Services
{
    /// <summary>
    /// Service for handling JSON export operations
    /// </summary>
    public class ExportService : IExportService
    {
        /// <summary>
        /// One logger is shared by all instances.
        /// </summary>
        private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        /// <inheritdoc />
        public bool ValidateExportPath(string exportPath)
        {
            // Returns false instead of throwing. Passing this check also creates any missing
            // directory as a side effect.
            if (string.IsNullOrWhiteSpace(exportPath))
            {
                return false;
            }

            try
            {
                // Ensure the directory exists
                var directory = Path.GetDirectoryName(exportPath);
                // A path with no directory part, such as "out.json", passes without creating
                // anything.
                if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
                {
                    Directory.CreateDirectory(directory);
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any error while checking or creating the directory is logged and turned into
                // false.
                _logger.Error(ex, ExportConstants.ExportErrorLogId, "Failed to validate export path: {ExportPath}", exportPath);
                return false;
            }
        }

        /// <inheritdoc />
        public string PrepareExportPath(string exportPath)
        {
            if (string.IsNullOrWhiteSpace(exportPath))
            {
                throw new ArgumentException("Export path cannot be null or empty", nameof(exportPath));
            }

            // Add default extension if missing
            if (!exportPath.EndsWith(".json", StringComparison.OrdinalIgnoreCase))
            {
                // "report" becomes "report.json" and "report.JSON" stays as it is. "data.txt"
                // becomes "data.txt.json".
                exportPath += ".json";
            }

            return exportPath;
        }

        /// <inheritdoc />
        public async Task<ExportResult> ExportToFileAsync(SessionDataExport exportData, string exportPath)
        {
            if (exportData == null)
            {
                // Bad input gives a failure result, not an exception.
                return ExportResult.CreateFailure("Export data cannot be null");
            }

            if (string.IsNullOrWhiteSpace(exportPath))
            {
                return ExportResult.CreateFailure("Please select an export file path first.");
            }

            try
            {
                // Cannot throw here, because a whitespace path was already rejected above.
                var preparedPath = PrepareExportPath(exportPath);

                // The directory is created before serialization, so no JSON is built for a path
                // that fails.
                if (!ValidateExportPath(preparedPath))
                {
                    return ExportResult.CreateFailure("Invalid export path");
                }

                // Serialize to JSON
                var json = await SerializeToJsonAsync(exportData);

                // Write to file
                await File.WriteAllTextAsync(preparedPath, json);

                _logger.Info("Session data exported successfully to: {ExportPath}", preparedPath);

                // The result carries the prepared path, including any added ".json", not the
                // caller's original string.
                return ExportResult.CreateSuccess(preparedPath);
            }
            catch (Exception ex)
            {
                // This logs the original path as passed in, not the prepared one.
                _logger.Error(ex, ExportConstants.ExportErrorLogId,
                    "Error exporting session data to: {ExportPath}", exportPath);

                // Keeping the exception in the result lets callers rethrow it as an inner
                // exception.
                return ExportResult.CreateFailure($"Error exporting session data: {ex.Message}", ex);
            }
        }

        /// <inheritdoc />
        public async Task WriteDebugLogAsync(Exception exception, string exportPath)
        {
            // Nothing is written without both an exception and a path.
            if (exception == null || string.IsNullOrWhiteSpace(exportPath))
            {
                return;
            }

            try
            {
                var debugLogPath = CreateDebugLogPath(exportPath);
                var errorContent = BuildDebugLogContent(exception, exportPath);

                // Overwrites any earlier debug log for the same export file name.
                await File.WriteAllTextAsync(debugLogPath, errorContent);
            }
            catch (Exception logEx)
            {
                // Errors while writing the debug log are only logged, so this method does not
                // throw from inside an error-handling path.
                _logger.Error(logEx, ExportConstants.LogFileErrorLogId, "Error logging session debug info to log file");
            }
        }

        private async Task<string> SerializeToJsonAsync(SessionDataExport exportData)
        {
            // Task.Run moves the CPU-bound serialization off the calling thread, for example the
            // UI thread.
            return await Task.Run(() => JsonSerializer.Serialize(exportData, ExportJsonSerializerConfig.Options));
        }

        private string CreateDebugLogPath(string exportPath)
        {
            var directory = Path.GetDirectoryName(exportPath);
            // GetDirectoryName returns null for a root path, and only then is the temp folder
            // used. For "out.json" it returns an empty string, so the log name stays relative.
            if (directory == null)
            {
                directory = Path.GetTempPath();
            }

            var fileName = Path.GetFileName(exportPath);
            // "C:\exports\run.json" gives "C:\exports\_debug_log_run.json.txt".
            var logFileName = $"_debug_log_{fileName}.txt";

            return Path.Combine(directory, logFileName);
        }

        private string BuildDebugLogContent(Exception exception, string exportPath)
        {
            // Uses local time, unlike the UTC timestamps in ExportExceptionLogger. Lines end with
            // "\n" on every platform.
            var content = $"Export Error - {DateTime.Now:yyyy-MM-dd HH:mm:ss}\n" +
                          $"Export Path: {exportPath}\n" +
                          $"Error Message: {exception.Message}\n" +
                          $"Stack Trace:\n{exception.StackTrace}\n";

            // Only one level of inner exception is written out.
            if (exception.InnerException != null)
            {
                content += $"\nInner Exception: {exception.InnerException.Message}\n" +
                           $"Inner Stack Trace:\n{exception.InnerException.StackTrace}\n";
            }

            return content;
        }
    }
}
