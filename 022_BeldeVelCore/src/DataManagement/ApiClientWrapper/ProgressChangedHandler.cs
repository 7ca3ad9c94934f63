namespace BeldeVel.DataManagement.ApiClientWrapper
{
    /// <summary>Reports a transfer's progress; the total and percentage are null while the size is unknown.</summary>
    public delegate void ProgressChangedHandler(long? totalFileSize, long totalBytesTransferred, double? progressPercentage);
}
