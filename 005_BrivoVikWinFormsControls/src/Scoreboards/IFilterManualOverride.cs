/*
 * Item carrying a settable manual override of filter visibility.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public interface IFilterManualOverride
{
    eFilterManualOverride FilterManualOverride { get; set; }
}
