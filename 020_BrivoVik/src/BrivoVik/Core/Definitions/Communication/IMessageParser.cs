using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication
{
    /// <summary>
    /// The contract every timing-feed parser shares; the feed-specific interfaces extend it.
    /// </summary>
    public interface IMessageParser
    {
        BaseTimingMessage[] GetInitializationMessages();
    }
}
