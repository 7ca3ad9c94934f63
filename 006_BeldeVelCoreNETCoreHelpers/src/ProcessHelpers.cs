using System.Diagnostics;

namespace BeldeVel.Core.NETCore.Helpers;

public static class ProcessHelpers
{
    /// <summary>
    /// With shell execution, a document path or URL opens in its associated program. Mono has no
    /// shell to open a document with, so on Linux the desktop's opener (xdg-open) is handed it,
    /// a path with '/' for the program's '\' separators.
    /// </summary>
    public static void StartProcessWithShell(string args) {
        if (Environment.OSVersion.Platform == PlatformID.Unix) {
            Process.Start(new ProcessStartInfo("xdg-open", "\"" + args.Replace('\\', '/') + "\"") { UseShellExecute = false });
            return;
        }
        Process.Start(new ProcessStartInfo { FileName = args, UseShellExecute = true });
    }

    public static void StartProcessWithShell(string filename, string args) {
        Process.Start(new ProcessStartInfo(filename, args) { UseShellExecute = true });
    }
}
