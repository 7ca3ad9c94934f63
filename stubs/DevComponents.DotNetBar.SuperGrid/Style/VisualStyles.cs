// Stand-in for DevComponents.DotNetBar.SuperGrid.Style.VisualStyles<T> (DevComponents SuperGrid): the styles of one grid
// part per state (default, read-only, selected, mouse over).
namespace DevComponents.DotNetBar.SuperGrid.Style
{
    public class VisualStyles<T> where T : new()
    {
        public T Default { get; set; } = new T();
        public T ReadOnly { get; set; } = new T();
        public T Selected { get; set; } = new T();
        public T MouseOver { get; set; } = new T();
    }
}
