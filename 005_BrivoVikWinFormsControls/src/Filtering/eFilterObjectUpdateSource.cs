/*
 * Labels the origin of a filter change, including one named DoNotRefilter.
 */
namespace BrivoVik.WinFormsControls.Filtering;

public enum eFilterObjectUpdateSource
{
    TreeCheck,
    Code,
    GlobalFilter,
    DoNotRefilter,
    FilterObjectUpdated,
    FilterTreeUpdated,
    FilterWizardUpdated
}
