/*
 * Championship scoreboard views: cars, or IMSA or WEC manufacturers, each labelled through a
 * Display name.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.ChampionshipScoreboard;

public enum eChampionshipScoreboardMode
{
    [Display(Name = "Cars")]
    Cars,
    [Display(Name = "IMSA Manufacturers")]
    IMSAManufacturers,
    [Display(Name = "WEC Manufacturers")]
    WECManufacturers
}
