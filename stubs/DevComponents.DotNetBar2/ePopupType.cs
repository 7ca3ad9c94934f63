// Stand-in for DevComponents.DotNetBar.ePopupType (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum ePopupType
    {
        Menu,
        Container
    }
}
