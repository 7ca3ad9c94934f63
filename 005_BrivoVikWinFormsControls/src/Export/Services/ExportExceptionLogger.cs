/*
 * Appends one-line exception records to a text file and uses a lock to keep appends from the same
 * instance apart. The constructor fixes the file path, either the one given or a default under
 * local application data, and creates its directory up front. Each LogException call builds a
 * UTC-timestamped line from the context, an optional message type, the exception type name and its
 * message, then appends that line.
 */
using System;
using System.Globalization;
using System.IO;
using BrivoVik.WinFormsControls.Export.Interfaces;

namespace BrivoVik.WinFormsControls.Export.Services
{
    /// <summary>
    /// Logger for export exceptions that differentiates them from normal data updates
    /// </summary>
    public class ExportExceptionLogger : IExportExceptionLogger
    {
        private readonly string _logFilePath;
        /// <summary>
        /// Only threads sharing this instance wait on it. Two instances writing to the same file do
        /// not share the lock.
        /// </summary>
        private readonly object _lockObject = new object();

        /// <summary>
        /// Creates a new instance of the ExportExceptionLogger
        /// </summary>
        /// <param name="logFilePath">Path to the log file</param>
        public ExportExceptionLogger(string logFilePath)
        {
            // Paths made only of whitespace are rejected along with null and empty ones.
            if (string.IsNullOrWhiteSpace(logFilePath))
            {
                throw new ArgumentException("Log file path cannot be null or empty", nameof(logFilePath));
            }

            _logFilePath = logFilePath;
            // The directory exists from construction onward, so each append only has to create or
            // extend the file.
            EnsureDirectoryExists();
        }

        /// <summary>
        /// Creates a new instance of the ExportExceptionLogger with default log file path
        /// </summary>
        public ExportExceptionLogger()
        {
            // The log ends up at LocalApplicationData\BrivoVik\Logs\export_exceptions.log.
            var defaultLogDirectory = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "BrivoVik", "Logs");
            _logFilePath = Path.Combine(defaultLogDirectory, "export_exceptions.log");
            EnsureDirectoryExists();
        }

        /// <inheritdoc />
        public void LogException(Exception exception, string context)
        {
            LogException(exception, context, null);
        }

        /// <inheritdoc />
        public void LogException(Exception exception, string context, string messageType)
        {
            // A null exception is dropped without writing anything.
            if (exception == null) return;

            // UTC with milliseconds and the invariant culture gives the same timestamp shape on
            // every user locale.
            var timestamp = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
            var logEntry = FormatLogEntry(timestamp, exception, context, messageType);

            WriteToFile(logEntry);
        }

        private static string FormatLogEntry(string timestamp, Exception exception, string context, string messageType)
        {
            // With messageType "X" the line reads "[ts] Context: c | MessageType: X | Exception:
            // IOException | Message: m". With null or empty, the MessageType segment is left out.
            var messageTypeInfo = string.IsNullOrEmpty(messageType) ? "" : $" | MessageType: {messageType}";
            return $"[{timestamp}] Context: {context}{messageTypeInfo} | " +
                   $"Exception: {exception.GetType().Name} | Message: {exception.Message}{Environment.NewLine}";
        }

        private void WriteToFile(string logEntry)
        {
            lock (_lockObject)
            {
                // Errors from the append are not caught here, so they reach whoever called
                // LogException.
                File.AppendAllText(_logFilePath, logEntry);
            }
        }

        private void EnsureDirectoryExists()
        {
            var directory = Path.GetDirectoryName(_logFilePath);
            // A bare file name has an empty directory part, so nothing is created and the file
            // resolves against the current working directory.
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }
        }
    }
}
