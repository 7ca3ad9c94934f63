namespace BrivoVik.Core.Definitions.Communication
{
    /// <summary>
    /// Marks an IFtpWebDAVTSMessageParser that is to be served over WebDAV; the connection
    /// factory picks the WebDAV interface for it.
    /// </summary>
    public interface IWebDAVTSMessageParser : IFtpWebDAVTSMessageParser
    {
    }
}
