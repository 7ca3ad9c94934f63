// Stand-in for DevComponents.DotNetBar.eDotNetBarStyle (DevComponents DotNetBar): the visual styles the callers set.
namespace DevComponents.DotNetBar
{
    public enum eDotNetBarStyle
    {
        OfficeXP,
        Office2000,
        VS2005,
        Office2003,
        Office2007,
        Windows7,
        VS2010,
        Office2010,
        Metro,
        Office2013,
        OfficeMobile2014,
        StyleManagerControlled
    }
}
