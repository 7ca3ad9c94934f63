namespace VALRAVIA.Fmsg.Logging
{
    /// <summary>
    /// Where the Fmsg client and the RIS connection write what happens on the connection.
    /// </summary>
    public interface ILogger
    {
        void Debug(string message);
        void Warn(string message);
        void Error(string message);
    }
}
