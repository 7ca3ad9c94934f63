/*
 * Announces bulk processing of a given eBulkProcessingType and carries no other payload. Both
 * string-based serialization methods throw NotSupportedException.
 */
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Messages;

[TimingMessage(BulkProcessingNotificationMessage.BpMessageType)]
public class BulkProcessingNotificationMessage : BaseTimingMessage
{
    public const string BpMessageType = "BP";

    /// <summary>
    /// Has no JsonPropertyName attribute, so unlike the short keys on other messages it keeps its
    /// own name in JSON unless a naming policy changes it.
    /// </summary>
    public eBulkProcessingType ProcessingType { get; set; }

    public BulkProcessingNotificationMessage() { }

    public BulkProcessingNotificationMessage(eBulkProcessingType processingType)
    {
        this.ProcessingType = processingType;
    }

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
