/*
 * Sort orders for the P2P dashboard, labelled Car #, Position and Track Position by Display names.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.Push2Pass;

public enum eP2PDashboardSortMode
{
    [Display(Name = "Car #")]
    CarNumber,
    [Display(Name = "Position")]
    Position,
    [Display(Name = "Track Position")]
    TrackPosition
}
