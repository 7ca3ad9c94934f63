using System.Diagnostics;

namespace BeldeVel.Core.NETCore.Helpers;

public static class ProcessHelpers
{
    /// <summary>
    /// With shell execution, a document path or URL opens in its associated program.
    /// </summary>
    public static void StartProcessWithShell(string args) {
        Process.Start(new ProcessStartInfo { FileName = args, UseShellExecute = true });
    }

    public static void StartProcessWithShell(string filename, string args) {
        Process.Start(new ProcessStartInfo(filename, args) { UseShellExecute = true });
    }
}
