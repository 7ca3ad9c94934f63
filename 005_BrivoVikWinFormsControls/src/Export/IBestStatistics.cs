using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// Best laptime statistics
/// </summary>
public interface IBestStatistics
{
    #region Properties

    /// <summary>
    /// Best laptime
    /// </summary>
    public Nullable<Double> BestLapTime { get; }

    /// <summary>
    /// Best rolling laptime
    /// </summary>
    public Nullable<Double> BestRollingLapTime { get; }

    /// <summary>
    /// Best theoretical lap time
    /// </summary>
    public Nullable<Double> BestTheoreticalLapTime { get; }

    /// <summary>
    /// Best sector times by sector name
    /// </summary>
    public Dictionary<String, Double> BestSectorTimes { get; }

    /// <summary>
    /// Best speed traps by trap name
    /// </summary>
    public Dictionary<String, Double> BestSpeedTraps { get; }

    #endregion
} 
