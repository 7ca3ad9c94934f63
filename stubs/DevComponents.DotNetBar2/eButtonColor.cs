// Stand-in for DevComponents.DotNetBar.eButtonColor (DevComponents DotNetBar): the values the program's files use.
namespace DevComponents.DotNetBar
{
    public enum eButtonColor
    {
        Flat,
        BlueOrb,
        BlueWithBackground,
        Office2007WithBackground,
        Office2010WithBackground,
        OfficeMobile2014,
        OrangeWithBackground
    }
}
