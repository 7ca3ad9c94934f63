namespace BrivoVik.Core.Definitions.Communication
{
    /// <summary>
    /// Marks an IFtpWebDAVTSMessageParser that is to be served over Ftp; the connection
    /// factory picks the Ftp interface for it.
    /// </summary>
    public interface IFtpTSMessageParser : IFtpWebDAVTSMessageParser
    {
    }
}
