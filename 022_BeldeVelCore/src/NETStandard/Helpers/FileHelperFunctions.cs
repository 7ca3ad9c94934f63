using System.IO;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// File checks and copies without any UI.
/// </summary>
public static class FileHelperFunctions
{
    public static bool FileCanBeOpenedForWrite(string aFileName)
    {
        return File.Exists(aFileName) && !IsFileInUse_Write(aFileName);
    }

    /// <summary>
    /// Tries an exclusive read-write open. Any exception counts as in use. A missing file returns
    /// false.
    /// </summary>
    public static bool IsFileInUse_Write(string aFileName)
    {
        if (File.Exists(aFileName))
        {
            try
            {
                using (new FileStream(aFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                }
            }
            catch (Exception)
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Copies all files and subfolders of sourceDirectory into destinationDirectory, creating it.
    /// Existing files are replaced only when overwrite is set.
    /// </summary>
    public static void CopyDirectory(string sourceDirectory, string destinationDirectory, bool overwrite = false)
    {
        Directory.CreateDirectory(destinationDirectory);
        foreach (string file in Directory.GetFiles(sourceDirectory))
        {
            File.Copy(file, Path.Combine(destinationDirectory, Path.GetFileName(file)), overwrite);
        }
        foreach (string directory in Directory.GetDirectories(sourceDirectory))
        {
            CopyDirectory(directory, Path.Combine(destinationDirectory, Path.GetFileName(directory)), overwrite);
        }
    }
}
