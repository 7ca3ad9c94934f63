namespace BrivoVik.Core.Definitions.UIUpdate.Database
{
    /// <summary>
    /// A database write that a UI update control hands to the data distribution for sending.
    /// </summary>
    public interface IUIDbMessage
    {
    }
}
