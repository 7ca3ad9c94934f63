/*
 * Internal scroll bar visual states and thumb positions, two enums in one file.
 */
namespace BrivoVik.WinFormsControls.ScrollBars;

internal enum eScrollBarState { Normal, PartMouseOver, ControlMouseOver, Pressed, Disabled }

internal enum eScrollThumbPosition { Top, Bottom, Left, Right}
