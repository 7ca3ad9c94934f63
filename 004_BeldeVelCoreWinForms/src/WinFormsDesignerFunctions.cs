/*
 * Reports design mode by checking whether the current process is named "devenv", the Visual Studio
 * host, disposing the Process handle afterward.
 */
using System.Diagnostics;

namespace BeldeVel.Core.WinForms
{
    public static class WinFormsDesignerFunctions
    {
        public static bool IsInDesignMode()
        {
            using (Process p = Process.GetCurrentProcess())
            {
                return p.ProcessName == "devenv";
            }
        }
    }
}
