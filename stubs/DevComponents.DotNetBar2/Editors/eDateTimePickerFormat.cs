// Stand-in for DevComponents.Editors.eDateTimePickerFormat (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.Editors
{
    public enum eDateTimePickerFormat
    {
        Short,
        Long,
        Custom
    }
}
