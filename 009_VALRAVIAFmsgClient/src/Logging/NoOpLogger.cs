namespace VALRAVIA.Fmsg.Logging
{
    /// <summary>
    /// Used when no logger is given: drops every message.
    /// </summary>
    public class NoOpLogger : ILogger
    {
        public void Debug(string message)
        {
        }

        public void Warn(string message)
        {
        }

        public void Error(string message)
        {
        }
    }
}
