using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Export;

/// <summary>
/// Best-X performance statistics
/// </summary>
public interface IBestXStatistics
{
    #region Properties

    /// <summary>
    /// Best X laps average time
    /// </summary>
    public Nullable<Double> BestXLapsAverage { get; }

    /// <summary>
    /// Best X percent laps average time
    /// </summary>
    public Nullable<Double> BestXPercentLapsAverage { get; }

    /// <summary>
    /// Best X sector times by sector name
    /// </summary>
    public Dictionary<String, Double> BestXSectorTimes { get; }

    /// <summary>
    /// Best X percent sector times by sector name
    /// </summary>
    public Dictionary<String, Double> BestXPercentSectorTimes { get; }

    /// <summary>
    /// Best X speed trap speeds by trap name
    /// </summary>
    public Dictionary<String, Double> BestXSpeedTrapSpeeds { get; }

    /// <summary>
    /// Best X percent speed trap speeds by trap name
    /// </summary>
    public Dictionary<String, Double> BestXPercentSpeedTrapSpeeds { get; }

    #endregion
} 
