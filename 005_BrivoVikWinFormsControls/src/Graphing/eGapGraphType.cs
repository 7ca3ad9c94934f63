/*
 * Gap graph reference choices, labelled Reference Car, Reference Time or Automatic Virtual Leader.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.Graphing;

public enum eGapGraphType
{
    [Display(Name = "Reference Car")]
    ReferenceCar,
    [Display(Name = "Reference Time")]
    ReferenceLapTime,
    [Display(Name = "Automatic Virtual Leader")]
    AutomaticVirtualLeader
}
