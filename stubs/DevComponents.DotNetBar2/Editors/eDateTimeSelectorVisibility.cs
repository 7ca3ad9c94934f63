// Stand-in for DevComponents.Editors.DateTimeAdv.eDateTimeSelectorVisibility (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.Editors.DateTimeAdv
{
    public enum eDateTimeSelectorVisibility
    {
        DateSelector,
        TimeSelector,
        Both
    }
}
