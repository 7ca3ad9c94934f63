// Stand-in for DevComponents.DotNetBar.eSymbolSet (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eSymbolSet
    {
        Awesome,
        Material
    }
}
