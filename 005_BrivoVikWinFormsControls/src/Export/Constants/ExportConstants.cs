namespace BrivoVik.WinFormsControls.Export.Constants;

/// <summary>
/// Constants used throughout the session export functionality.
/// </summary>
public static class ExportConstants
{
    // File dialog and extension constants
    public const string JsonFileFilter = "JSON File (*.json)|*.json";
    public const string JsonExtension = ".json";
    /// <summary>
    /// The base name without extension. JsonExtension is appended separately.
    /// </summary>
    public const string DefaultFileName = "session_export";
    
    // Log file prefixes
    public const string DebugLogPrefix = "_debug_log_";
    public const string MessageLogPrefix = "SessionExport_Messages_";
    
    // Directory and file names
    public const string AppDataFolderName = "BrivoVik";
    public const string LogsFolderName = "Logs";
    public const string ExceptionLogFileName = "export_exceptions.log";
    
    // Time formatting
    public const string ExportTimeFormat = "yyyy-MM-dd HH:mm:ss";
    /// <summary>
    /// The same as ExportTimeFormat plus milliseconds, so log entries within one second can be told
    /// apart.
    /// </summary>
    public const string ExceptionLogTimeFormat = "yyyy-MM-dd HH:mm:ss.fff";
    /// <summary>
    /// No separators or colons, so the text can go straight into a file name.
    /// </summary>
    public const string LogTimeFormat = "yyyyMMdd_HHmmss";
    
    // Sector time validation threshold
    public const double SectorTimeThreshold = 0.0;
    
    // Code quality thresholds
    public const int MaxMethodComplexity = 10;
    public const int MaxMethodLines = 20;
    public const int MaxClassLines = 200;
    
    // Error codes for debugging
    public static readonly string ExportErrorLogId = "{A1B2C3D4-E5F6-7890-ABCD-EF1234567890}";
    public static readonly string LogFileErrorLogId = "{A1B2C3D4-E5F6-7890-ABCD-EF1234567891}";
    
    // Error messages
    public const string ErrorMissingExportPath = "Please select an export file path first.";
    public const string ErrorExportFailed = "Error exporting session data";
    public const string ErrorLogWriteFailed = "Error logging session debug info to log file";
    
    // Success messages
    public const string SuccessExportCompleted = "Session data exported successfully to: {0}";
}
