using NLog;

namespace BeldeVel.Core.NETStandard.Logging;

/// <summary>
/// NLog logger whose messages carry a fixed identifier (a GUID string) naming the place in the code
/// that wrote them. Classes create it through LogManager.GetCurrentClassLogger(typeof(ExtendedLogger)).
/// </summary>
public class ExtendedLogger : Logger
{
    public void TraceExt(string id, string message) => WriteExt(LogLevel.Trace, id, message);

    public void DebugExt(string id, string message) => WriteExt(LogLevel.Debug, id, message);

    public void InfoExt(string id, string message) => WriteExt(LogLevel.Info, id, message);

    /// <summary>
    /// As DebugExt and InfoExt, the message formatted with <paramref name="args"/>.
    /// </summary>
    public void DebugExt(string id, string message, params object[] args) => WriteExt(LogLevel.Debug, id, message, args);

    public void InfoExt(string id, string message, params object[] args) => WriteExt(LogLevel.Info, id, message, args);

    public void WarnExt(string id, string message) => WriteExt(LogLevel.Warn, id, message);

    public void ErrorExt(string id, string message) => WriteExt(LogLevel.Error, id, message);

    /// <summary>
    /// Logs an exception at Info level under the identifier <paramref name="id"/>; the message is
    /// formatted with <paramref name="args"/> when there are any.
    /// </summary>
    public void Info(Exception exception, string id, string message, params object[] args)
    {
        if (!IsEnabled(LogLevel.Info))
        {
            return;
        }

        var logEvent = new LogEventInfo(LogLevel.Info, Name, null, message, args, exception);
        logEvent.Properties["MessageId"] = id;
        Log(typeof(ExtendedLogger), logEvent);
    }

    private void WriteExt(LogLevel level, string id, string message, object[] args = null)
    {
        if (!IsEnabled(level))
        {
            return;
        }

        var logEvent = args == null ? new LogEventInfo(level, Name, message) : new LogEventInfo(level, Name, null, message, args);
        logEvent.Properties["MessageId"] = id;
        Log(typeof(ExtendedLogger), logEvent);
    }
}
