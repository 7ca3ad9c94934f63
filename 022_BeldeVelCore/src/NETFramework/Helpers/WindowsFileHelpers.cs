using System.IO;

namespace BeldeVel.Core.NETFramework.Helpers;

public static class WindowsFileHelpers
{
    /// <summary>
    /// Creates a new, empty folder of its own under the user's temporary folder, below a folder
    /// named aProgramName, and returns its path without a trailing separator. Each call gives a
    /// different folder, so callers may extract into it or delete it without meeting each other.
    /// </summary>
    public static string GetTemporaryDirectory(string aProgramName)
    {
        string lDirectory = Path.Combine(Path.GetTempPath(), aProgramName, Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(lDirectory);
        return lDirectory;
    }

    /// <summary>
    /// Opens Windows Explorer on the folder of aFilePath with the file selected.
    /// </summary>
    public static void OpenWindowsExplorerAndSelectFile(string aFilePath)
    {
        System.Diagnostics.Process.Start("explorer.exe", "/select,\"" + aFilePath + "\"");
    }
}
