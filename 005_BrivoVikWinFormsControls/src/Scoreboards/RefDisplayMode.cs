/*
 * Display modes for a reference value, from plain value to delta time.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public enum RefDisplayMode { Value, Blank, Position, NoSpecialDisplay, None, Both, DeltaTime, GlobalIdentifier, ManualJumpDisplay, NoReference };
