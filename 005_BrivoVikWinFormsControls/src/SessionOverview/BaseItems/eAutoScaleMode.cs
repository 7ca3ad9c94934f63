using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

/// <summary>
/// FullSession is first and the default; Display names are the shown labels.
/// </summary>
public enum eAutoScaleMode
{
    [Display(Name ="Full Session")]
    FullSession,
    [Display(Name = "Elapsed")]
    ElapsedTime,
    [Display(Name = "Window")]
    Window
}
