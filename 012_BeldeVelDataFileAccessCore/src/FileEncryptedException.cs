namespace BeldeVel.DataFileAccess.Core;

/// <summary>
/// Thrown when one or more of the given files are encrypted
/// </summary>
public class FileEncryptedException : Exception
{
    /// <summary>
    /// Carries a message only, with no inner exception.
    /// </summary>
    public FileEncryptedException(string message) : base(message)
    {
    }
}
