/*
 * Bundles what is plotted for one driver: an identifier and categorisation, a main series, a
 * linear regression line, two averaging series, a scatter series, and in-car and active flags.
 * Every series except the regression line may be null, so callers must check before using them.
 */
using OxyPlot.Series;
using BeldeVel.Core.NETStandard.Graphing;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;

public class DriverPlotItem(string driverId,
                            string categorisation,
                            SeriesContainer? series,
                            HHOxyLineSeries linearRegressionSeries,
                            SeriesContainer? movingAverageSeries,
                            SeriesContainer? raisingAverageSeries,
                            ScatterSeries? scatterSeries)
{
    public string DriverId { get; set; } = driverId;
    public string Categorisation { get; set; } = categorisation;

    public bool IsInCar { get; set; }
    /// <summary>
    /// A new item is active by default, while IsInCar starts false.
    /// </summary>
    public bool IsActive { get; set; } = true;

    public SeriesContainer? Series { get; set; } = series;
    public HHOxyLineSeries LinearRegressionSeries { get; set; } = linearRegressionSeries;

    public SeriesContainer? MovingAverageSeries { get; set; } = movingAverageSeries;

    public SeriesContainer? RaisingAverageSeries { get; set; } = raisingAverageSeries;

    public ScatterSeries? ScatterSeries { get; set; } = scatterSeries;
}
