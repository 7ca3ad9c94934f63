using GalveZa.Core.Definitions.Communication.Messages;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Implementation.Messages;

/// <summary>
/// Used for late joiners. Both when a new client connects to a session (e.g. web interface) or when a new/secondary feed is started. Terminal 0 can start earlier than stated timing feeds, and miss out on data.
/// </summary>
[TimingMessage(BulkTimingMessage.BtmMessageType)]
public class BulkTimingMessage : BaseTimingMessage
{
    public const string BtmMessageType = "BTM";

    /// <summary>
    /// Both values are stored as given; a null list stays null.
    /// </summary>
    public BulkTimingMessage(bool shouldReset, List<BaseTimingMessage> allMessages)
    {
        this.ShouldReset = shouldReset;
        this.AllMessages = allMessages;
    }

    [JsonPropertyName("sr")]
    public bool ShouldReset { get; set; }

    /// <summary>
    /// Declared as the base type. By default System.Text.Json writes each element by that declared
    /// type, so subclass properties are only kept when polymorphism is configured.
    /// </summary>
    [JsonPropertyName("am")]
    public List<BaseTimingMessage> AllMessages { get; set; }


    #region Do not use

    public override bool DeserializeMessage(string[] messageParams)
    {
        throw new NotSupportedException();
    }

    public override string SerializeMessage()
    {
        throw new NotSupportedException();
    }

    #endregion
}
