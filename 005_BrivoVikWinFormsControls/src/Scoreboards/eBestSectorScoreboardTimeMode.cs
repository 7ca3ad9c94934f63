/*
 * Reference time choices for the best sector scoreboard; XBest and XPercentBest show as Best X and
 * Best X%.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.Scoreboards;

public enum eBestSectorScoreboardTimeMode
{
    [Display(Name = "Best Theo")]
    BestTheo,
    [Display(Name = "Best Lap")]
    BestLap,
    [Display(Name = "Best Rolling")]
    BestRolling,
    [Display(Name = "Best X")]
    XBest,
    [Display(Name = "Best X%")]
    XPercentBest
}
