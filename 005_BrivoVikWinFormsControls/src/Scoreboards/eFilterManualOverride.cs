/*
 * ForceVisible and ForcedInvisible are aliases holding the same values as Visible and Hidden.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public enum eFilterManualOverride { Disabled, Visible, Hidden, ForceVisible = Visible, ForcedInvisible = Hidden }
