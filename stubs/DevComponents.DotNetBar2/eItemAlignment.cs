// Stand-in for DevComponents.DotNetBar.eItemAlignment (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eItemAlignment
    {
        Near,
        Center,
        Far
    }
}
