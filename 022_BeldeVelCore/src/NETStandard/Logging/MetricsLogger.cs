using NLog;

namespace BeldeVel.Core.NETStandard.Logging;

/// <summary>
/// NLog logger for metrics: each call writes one Info event that names the metric and carries its
/// value, so the NLog configuration can route the "MetricsLogger" logger to its own target.
/// Classes create it through LogManager.GetLogger("MetricsLogger", typeof(MetricsLogger)).
/// </summary>
public class MetricsLogger : Logger
{
    /// <summary>
    /// Logs <paramref name="value"/> under <paramref name="name"/>; <paramref name="cumulative"/>
    /// travels with the event as the property "Cumulative".
    /// </summary>
    public void Metric(string name, double value, bool cumulative)
    {
        if (!IsEnabled(LogLevel.Info))
        {
            return;
        }

        var logEvent = LogEventInfo.Create(LogLevel.Info, Name, null, "{0}={1}", new object[] { name, value });
        logEvent.Properties["MetricName"] = name;
        logEvent.Properties["MetricValue"] = value;
        logEvent.Properties["Cumulative"] = cumulative;
        Log(typeof(MetricsLogger), logEvent);
    }
}
