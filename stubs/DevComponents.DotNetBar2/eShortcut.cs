// Stand-in for DevComponents.DotNetBar.eShortcut (DevComponents DotNetBar): the keyboard shortcuts the callers name,
// each with the value of its System.Windows.Forms.Keys combination.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public enum eShortcut
    {
        None = 0,
        AltDown = Keys.Alt | Keys.Down,
        CtrlA = Keys.Control | Keys.A,
        CtrlC = Keys.Control | Keys.C,
        CtrlV = Keys.Control | Keys.V,
        CtrlX = Keys.Control | Keys.X,
        CtrlY = Keys.Control | Keys.Y,
        CtrlZ = Keys.Control | Keys.Z,
        Del = Keys.Delete,
        F1 = Keys.F1,
        F2 = Keys.F2,
        Ins = Keys.Insert
    }
}
