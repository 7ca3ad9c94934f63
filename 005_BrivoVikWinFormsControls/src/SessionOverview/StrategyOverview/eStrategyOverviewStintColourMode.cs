/*
 * Ways to colour stints in the strategy overview: by category, car, driver, driver categorization
 * or tyre specification, or as average lap time or degradation heatmaps, with labels from Display
 * names.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

public enum eStrategyOverviewStintColourMode
{
    [Display(Name = "Category")]
    Category,
    [Display(Name = "Car")]
    Car,
    [Display(Name = "Driver")]
    Driver,
    [Display(Name = "Driver categorization")]
    DriverCategorization,
    [Display(Name = "Tyre Specification")]
    TyreSpec,
    [Display(Name = "Average LT Heatmap")]
    AvgLapTimeHeatMap,
    [Display(Name = "Degradation Heatmap")]
    DegradationHeatMap
}
