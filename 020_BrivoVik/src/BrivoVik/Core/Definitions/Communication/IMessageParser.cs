using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication
{
    /// <summary>
    /// The contract every timing-feed parser shares; the feed-specific interfaces extend it.
    /// GetInitializationMessages is declared here only, so a Visual Basic parser that implements
    /// several feed interfaces meets it with one Implements clause naming any of them.
    /// </summary>
    public interface IMessageParser
    {
        BaseTimingMessage[] GetInitializationMessages();
    }
}
