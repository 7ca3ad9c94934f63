using BrivoVik.Core.Definitions;

namespace BrivoVik.WinFormsControls.Export.Interfaces;

/// <summary>
/// Result object for export operations with detailed error information.
/// </summary>
public class ExportResult
{
    /// <summary>
    /// Gets or sets whether the export operation was successful.
    /// </summary>
    public bool Success { get; set; }
    
    /// <summary>
    /// Gets or sets the error message if the export failed.
    /// </summary>
    public string ErrorMessage { get; set; }
    
    /// <summary>
    /// Gets or sets the path where the file was exported.
    /// </summary>
    public string ExportedFilePath { get; set; }
    
    /// <summary>
    /// Gets or sets the exception that occurred during export, if any.
    /// </summary>
    public Exception Exception { get; set; }
    
    /// <summary>
    /// Creates a successful export result.
    /// </summary>
    /// <param name="filePath">The path where the file was exported.</param>
    /// <returns>A successful ExportResult.</returns>
    public static ExportResult CreateSuccess(string filePath)
    {
        // ErrorMessage and Exception stay null on success.
        return new ExportResult { Success = true, ExportedFilePath = filePath };
    }
    
    /// <summary>
    /// Creates a failed export result.
    /// </summary>
    /// <param name="errorMessage">The error message describing what went wrong.</param>
    /// <param name="exception">The exception that occurred, if any.</param>
    /// <returns>A failed ExportResult.</returns>
    public static ExportResult CreateFailure(string errorMessage, Exception exception = null)
    {
        // The exception is optional, so a failure can carry only a message.
        return new ExportResult 
        { 
            Success = false, 
            ErrorMessage = errorMessage,
            Exception = exception
        };
    }
}

/// <summary>
/// Carries per-message-type counts plus the type last handled.
/// </summary>
public class MessageStatisticsEventArgs : EventArgs
{
    public IReadOnlyDictionary<string, int> Statistics { get; }

    public string LastProcessedMessageType { get; }

    public MessageStatisticsEventArgs(IReadOnlyDictionary<string, int> statistics, string lastMessageType)
    {
        // Stores the given dictionary itself, not a copy.
        Statistics = statistics;
        LastProcessedMessageType = lastMessageType;
    }
}
