/*
 * Shows open and save dialogs and returns the chosen paths, with optional checks that the chosen
 * files are not locked by another process. Also provides file name, size, date, checksum and
 * folder-access helpers. The lock tests here open the file through the Visual Basic FileSystem API
 * with an exclusive share mode and treat any failure as "in use". Empty strings, empty arrays and
 * null mark cancelled or refused choices, so callers must check the return value before using it.
 */
using NLog;

using BeldeVel.Core.NETFramework.Helpers;

using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;

using FileSystem = Microsoft.VisualBasic.FileSystem;
using OpenMode = Microsoft.VisualBasic.OpenMode;
using OpenShare = Microsoft.VisualBasic.OpenShare;
using OpenAccess = Microsoft.VisualBasic.OpenAccess;
using BeldeVel.Core.NETStandard.Helpers;

namespace BeldeVel.Core.WinForms.Helpers
{
    public static class FileHelperFunctionsWinForms
    {
        /// <summary>
        /// Used only by GetFolderAccess to trace each probing step.
        /// </summary>
        private static readonly BeldeVel.Core.NETStandard.Logging.ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<BeldeVel.Core.NETStandard.Logging.ExtendedLogger>();

        /// <summary>
        /// Returns "" when the dialog is cancelled.
        /// </summary>
        public static string GetLoadFilePath(string fileTypeString, string baseDirectory = "")
        {
            OpenFileDialog theDialog = new OpenFileDialog();

            theDialog.Filter = fileTypeString;
            theDialog.InitialDirectory = baseDirectory;
            if (theDialog.ShowDialog() == DialogResult.OK)
            {
                return theDialog.FileName;
            }
            else
            {
                return "";
            }
        }

        public static string GetLoadFilePathWithSafetyTest(string fileTypeString, string baseDirectory = "")
        {
            OpenFileDialog theDialog = new OpenFileDialog();

            theDialog.Filter = fileTypeString;
            theDialog.InitialDirectory = baseDirectory;
            if (theDialog.ShowDialog() == DialogResult.OK)
            {
                // Cancelled and locked choices both return "", so callers cannot tell them apart.
                if (FileHelperFunctions.FileCanBeOpenedForWrite(theDialog.FileName))
                {
                    return theDialog.FileName;
                }
                else
                {
                    return "";
                }
            }
            return "";
        }

        public static string GetSaveFilePath(string fileTypeString, string extension, string baseDirectory, bool aCheckFile, string aDefaultFileName)
        {
            SaveFileDialog theDialog = new SaveFileDialog();
            theDialog.Filter = fileTypeString;
            // The same flag turns on both the overwrite prompt and the lock check below.
            theDialog.OverwritePrompt = aCheckFile;
            if (aDefaultFileName != null)
            {
                theDialog.FileName = aDefaultFileName;
            }
            // The starting folder is created before the dialog opens, so it exists even if the
            // user cancels.
            if (!String.IsNullOrEmpty(baseDirectory))
            {
                if (!Directory.Exists(baseDirectory))
                {
                    Directory.CreateDirectory(baseDirectory);
                }
            }
            theDialog.InitialDirectory = baseDirectory;
            if (theDialog.ShowDialog() == DialogResult.OK)
            {
                string returnString = theDialog.FileName;

                if (aCheckFile)
                {
                    // A new file name skips the lock check. An existing file that is locked
                    // elsewhere shows an error and returns "".
                    if (File.Exists(returnString) && FileHelperFunctions.IsFileInUse_Write(returnString))
                    {
                        MessageBox.Show("The current file cannot be overwritten as it is currently open in another application.", "Cannot save here", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return "";
                    }
                }
                // Cuts trailing copies of extension until none remain, then appends it
                // once. For example, "a.txt.txt" gives "a.txt", and "my.txtfile.txt" gives
                // "my.txtfile.txt". The extension must be non-empty or this loop never ends.
                while (returnString.EndsWith(extension))
                {
                    returnString = returnString.Substring(0, returnString.Length - extension.Length);
                }

                returnString += extension;
                return returnString;
            }
            else
            {
                return "";
            }
        }

        public static string GetSaveFilePath(string fileTypeString, string extension, string baseDirectory = "")
        {
            // Defaults to prompting on overwrite and checking locks, with no suggested file name.
            return FileHelperFunctionsWinForms.GetSaveFilePath(fileTypeString, extension, baseDirectory, true);
        }

        public static string GetSaveFilePath(string fileTypeString, string extension, string baseDirectory, bool aCheckFile)
        {
            // A null default name leaves the dialog's FileName untouched.
            return FileHelperFunctionsWinForms.GetSaveFilePath(fileTypeString, extension, baseDirectory, aCheckFile, null);
        }

        /// <summary>
        /// A missing file gives false, so true means the file exists and opened without a share
        /// conflict.
        /// </summary>
        public static bool FileCanBeOpenedForRead(string aFileName)
        {
            return File.Exists(aFileName) && !IsFileInUse_Read(aFileName);
        }

        public static bool FileCanBeOpenedForWrite(string aFileName)
        {
            return File.Exists(aFileName) && !IsFileInUse_Write(aFileName);
        }

        /// <summary>
        /// FreeFile picks an unused VB file number. Opening with ReadWrite and LockReadWrite fails
        /// if another handle holds the file, and every exception, including access denied, is
        /// reported as in use. A missing file returns false.
        /// </summary>
        public static bool IsFileInUse_Write(string aFileName)
        {
            if (File.Exists(aFileName))
            {
                try
                {
                    int fileNumber = FileSystem.FreeFile();
                    FileSystem.FileOpen(fileNumber, aFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite, -1);
                    FileSystem.FileClose(fileNumber);
                }
                catch (Exception ex)
                {
                    return true;
                }
            }
            return false;
        }

        public static bool IsFileInUse_Read(string aFileName)
        {
            if (File.Exists(aFileName))
            {
                try
                {
                    int fileNumber = FileSystem.FreeFile();
                    // Same probe with read access that denies other readers; any exception counts
                    // as in use.
                    FileSystem.FileOpen(fileNumber, aFileName, OpenMode.Binary, OpenAccess.Read, OpenShare.LockRead, -1);
                    FileSystem.FileClose(fileNumber);
                }
                catch (Exception ex)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns the name unchanged when no file of that name exists. Otherwise it inserts "(2)",
        /// "(3)" and so on before the extension until an unused name is found. With "r.txt" and
        /// "r(2).txt" both present, the result is "r(3).txt".
        /// </summary>
        public static object IncrementFileName(string aFileName)
        {
            string newFileName = aFileName;
            int counter = 2;

            while (File.Exists(aFileName))
            {
                // Restarting from the original name on each pass keeps counters from stacking into
                // "r(2)(3).txt".
                aFileName = newFileName;
                string extension = Path.GetExtension(aFileName);

                // Every trailing copy of the extension is removed, so "r.txt.txt" becomes
                // "r(2).txt". A name without an extension just gets "(2)" appended.
                while (extension.Length > 0 && aFileName.EndsWith(extension))
                {
                    aFileName = aFileName.Substring(0, aFileName.Length - extension.Length);
                }

                aFileName = aFileName + "(" + counter.ToString() + ")" + extension;
                counter++;
            }
            return aFileName;
        }

        public static string[] GetLoadMultipleFilesPathWithSafetyTest(string fileTypeString, string baseDirectory)
        {
            OpenFileDialog theDialog = new OpenFileDialog();

            theDialog.Filter = fileTypeString;
            theDialog.InitialDirectory = baseDirectory;
            theDialog.Multiselect = true;
            if (theDialog.ShowDialog() == DialogResult.OK)
            {
                for (int i = 0; i <= theDialog.FileNames.Length - 1; i++)
                {
                    if (!FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(theDialog.FileNames[i]))
                    {
                        return new string[] { };
                    }
                }
                return theDialog.FileNames;
            }
            else
            {
                return null;
            }
        }

        public static string RemoveInvalidFileNameChars(string UserInput)
        {
            // Every character invalid in a file name is stripped rather than replaced, path
            // separators included, so "a:b?.txt" becomes "ab.txt" on Windows.
            foreach (char ic in Path.GetInvalidFileNameChars())
            {
                UserInput = UserInput.Replace(ic.ToString(), string.Empty);
            }
            return UserInput;
        }

        public static bool FilenameIsOK(string fileName)
        {
            try
            {
                string filename = Path.GetFileName(fileName);
                string directoryName = Path.GetDirectoryName(fileName);
                // A path with no parent directory, such as a root, gives a null directory name.
                // Intersect then throws ArgumentNullException, which the ArgumentException handler
                // catches, so the result is false.
                return (!filename.Intersect(Path.GetInvalidFileNameChars()).Any() && !directoryName.Intersect(Path.GetInvalidPathChars()).Any());
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        /// <summary>
        /// This method tries to create a file in the supplied directory. It does NOT check for empty fiolders but will create the folder if it doesn't exist
        /// </summary>
        /// <param name="sDirectory"></param>
        /// <returns></returns>
        public static bool GetFolderAccess(string sDirectory)
        {
            try
            {
                // Marks a folder created only for this probe so it can be removed after the file
                // test.
                bool isTempDir = false;

                if (!System.IO.Directory.Exists(sDirectory))
                {
                    System.IO.Directory.CreateDirectory(sDirectory);
                    isTempDir = true;
                }

                _logger.TraceExt("{71A0D7D2-2FC7-47AF-8ECE-1C433A817B3C}", "Writing test file.");
                // Creating, reopening and deleting an empty file checks write, read and delete
                // rights in turn. Any failure falls to the catch and returns false. Paths are
                // joined with a backslash after any trailing one is trimmed.
                using (FileStream fs = new FileStream(sDirectory.TrimEnd('\\') + "\\test.test.test", FileMode.Create, FileAccess.Write))
                using (StreamWriter w = new StreamWriter(fs)) {
                }
                _logger.TraceExt("{C1F1DBE1-ECBE-43DB-A37D-A95E8579D2AE}", "Opening test file.");
                using (FileStream fs = new FileStream(sDirectory.TrimEnd('\\') + "\\test.test.test", FileMode.Open, FileAccess.Read))
                using (StreamReader r = new StreamReader(fs)) {
                }
                _logger.TraceExt("{14D5F936-689B-4CB8-9349-B742AB02809F}", "Deleting test file.");
                System.IO.File.Delete(sDirectory.TrimEnd('\\') + "\\test.test.test");

                if (isTempDir)
                {
                    System.IO.Directory.Delete(sDirectory, true);
                }

                _logger.TraceExt("{72AD7CD6-87D2-4E70-990D-0129C2C02E77}", "Creating test directory: " + sDirectory.TrimEnd('\\') + "\\test.test.test.test");
                // Checks the right to create and remove subfolders. If the folder was made above,
                // it has already been deleted, so this call recreates it as the parent and only
                // the subfolder is removed; the folder remains afterwards.
                System.IO.Directory.CreateDirectory(sDirectory.TrimEnd('\\') + "\\test.test.test.test");
                _logger.TraceExt("{90A11FA2-ACCA-4D81-AB20-85E0E849632C}", "Deleting test directory: " + sDirectory.TrimEnd('\\') + "\\test.test.test.test");
                System.IO.Directory.Delete(sDirectory.TrimEnd('\\') + "\\test.test.test.test");

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public static string GetFileMD5CheckSum(string aFilePath)
        {
            // Files that are missing or locked for writing yield "" instead of a hash.
            if (!FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(aFilePath))
            {
                return "";
            }
            return Md5FileSync.GetMd5HashOfFile(aFilePath);
        }

        public static string GetFileSize(string TheFile)
        {
            if (TheFile.Length == 0)
            {
                return "";
            }

            if (!File.Exists(TheFile))
            {
                return "";
            }

            long FileBytes = new System.IO.FileInfo(TheFile).Length;

            try
            {
                // Whole units are divided with integer division before formatting, so 1536 bytes
                // gives "1.00 KB", not "1.50 KB". FormatNumber follows the current culture for
                // separators.
                if (FileBytes < 1023)
                {
                    return Microsoft.VisualBasic.Strings.FormatNumber(Convert.ToDouble(FileBytes), 2, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault) + " bytes";
                }
                else if (FileBytes < 1048575)
                {
                    return Microsoft.VisualBasic.Strings.FormatNumber(Convert.ToDouble((FileBytes / 1024)), 2, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault) + " KB";
                }
                else if (FileBytes < 1073741823)
                {
                    return Microsoft.VisualBasic.Strings.FormatNumber(Convert.ToDouble((FileBytes / 1048576)), 2, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault) + " MB";
                }
                else if (FileBytes < 1099511627775)
                {
                    return Microsoft.VisualBasic.Strings.FormatNumber(Convert.ToDouble((FileBytes / 1073741824)), 2, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault) + " GB";
                }
                else
                {
                    return Microsoft.VisualBasic.Strings.FormatNumber(Convert.ToDouble((FileBytes / 1099511627776)), 2, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault, Microsoft.VisualBasic.TriState.UseDefault) + " TB";
                }
            }
            catch
            {
                return "";
            }
        }

        public static long GetFileSizeNumerical(string TheFile)
        {
            // Empty paths and missing files both give 0, the same as an empty file.
            if (TheFile.Length == 0)
            {
                return 0;
            }

            if (!File.Exists(TheFile))
            {
                return 0;
            }

            return new System.IO.FileInfo(TheFile).Length;
        }

        public static DateTime GetFileCreationDate(string TheFile)
        {
            if (!File.Exists(TheFile))
            {
                return DateTime.MinValue;
            }

            // Missing files give DateTime.MinValue; real dates are returned in UTC.
            return new System.IO.FileInfo(TheFile).CreationTimeUtc;
        }
    }
}
