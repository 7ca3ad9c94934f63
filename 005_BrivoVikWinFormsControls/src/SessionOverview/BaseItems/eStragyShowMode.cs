/*
 * Strategy display modes: estimated stints, fixed-length stints, full strategy, or no limits.
 */
namespace BrivoVik.WinFormsControls.SessionOverview.BaseItems;

public enum eStragyShowMode
{
    EstimatedStints,
    FixedLengthStints,
    Strategy,
    NoLimits
}
