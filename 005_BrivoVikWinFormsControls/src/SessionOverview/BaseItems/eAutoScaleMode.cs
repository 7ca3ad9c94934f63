using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

/// <summary>
/// FullSession is first and the default; Display names are the shown labels (also those of the combo box in BaseRaceVisualiser).
/// </summary>
public enum eAutoScaleMode
{
    [Display(Name ="Full Session")]
    FullSession,
    [Display(Name = "Elapsed")]
    ElapsedTime,
    [Display(Name = "Window")]
    Window,
    [Display(Name = "1 Lap")]
    Lap,
    [Display(Name = "Display Time")]
    DisplayTime
}
