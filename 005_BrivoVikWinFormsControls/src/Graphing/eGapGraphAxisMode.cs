/*
 * Gap graph x-axis choice, labelled Elapsed Time or Lap Number.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.Graphing;

public enum eGapGraphAxisMode
{
    [Display(Name = "Elapsed Time")]
    Time,
    [Display(Name = "Lap Number")]
    LapNumber
}
