using System;
using System.Threading.Tasks;

namespace BrivoVik.WinFormsControls.Export.Interfaces;

/// <summary>
/// Service interface for exporting session data
/// </summary>
public interface IExportService
{
    #region Methods

    /// <summary>
    /// Validates export path
    /// </summary>
    public Boolean ValidateExportPath(String exportPath);

    /// <summary>
    /// Prepares export path
    /// </summary>
    public String PrepareExportPath(String exportPath);

    /// <summary>
    /// Exports session data to a file
    /// </summary>
    public Task<ExportResult> ExportToFileAsync(SessionDataExport exportData, String exportPath);

    /// <summary>
    /// Writes debug information for an exception
    /// </summary>
    public Task WriteDebugLogAsync(Exception exception, String exportPath);

    #endregion Methods
}

/// <summary>
/// Interface for exception logging during export operations
/// </summary>
public interface IExportExceptionLogger
{
    #region Methods

    /// <summary>
    /// Logs exceptions during export operations
    /// </summary>
    void LogException(Exception exception, String context);

    /// <summary>
    /// Logs exceptions with specific message type
    /// </summary>
    void LogException(Exception exception, String context, String messageType);

    #endregion Methods
}
