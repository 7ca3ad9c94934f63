// Stand-in for DevComponents.DotNetBar.BarFunctions (DevComponents DotNetBar): the style test that owner-drawn
// controls (005's LineStyleComboBoxEx, MarkerStyleComboBoxEx) make before painting with the Office 2007 colour tables.
namespace DevComponents.DotNetBar
{
    public static class BarFunctions
    {
        /// <summary>True for the styles drawn with the Office 2007 colour tables (Office 2007 and the later ones).</summary>
        public static bool IsOffice2007Style(eDotNetBarStyle style)
        {
            return style == eDotNetBarStyle.Office2007 || style == eDotNetBarStyle.Windows7 || style == eDotNetBarStyle.Office2010
                || style == eDotNetBarStyle.Metro || style == eDotNetBarStyle.Office2013 || style == eDotNetBarStyle.OfficeMobile2014
                || style == eDotNetBarStyle.StyleManagerControlled;
        }
    }
}
