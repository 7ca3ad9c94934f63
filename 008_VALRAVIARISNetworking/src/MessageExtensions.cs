/*
 * Turns protobuf messages into wire envelopes. ToFmsgMessage tags the serialized bytes with the
 * type's namespace-dot-name. ToRisRequest wraps the bytes, together with a conversation id, in a
 * RisRequest, and RisConnection then sends that request through ToFmsgMessage.
 */
using Google.Protobuf;
using VALRAVIA.Fmsg.Protocol;
using VALRAVIA.RIS.Protocol.v1;

namespace VALRAVIA.RIS.Networking
{
    internal static class MessageExtensions
    {
        public static FmsgMessage ToFmsgMessage(this IMessage message)
        {
            // The receiving side compares this namespace-dot-name form against PayloadType to find
            // the type. For a nested type, the outer type's name is not part of it.
            string protobuf_message_type = message.GetType().Namespace + "." + message.GetType().Name;
            byte[] encoded = message.ToByteArray();
            return new FmsgMessage(protobuf_message_type, encoded);
        }

        public static RisRequest ToRisRequest(this IMessage message, string conversationId)
        {
            string protobuf_message_type = message.GetType().Namespace + "." + message.GetType().Name;
            byte[] encoded = message.ToByteArray();
            RisRequest risRequest = new RisRequest()
            {
                ConversationId = conversationId,
                MessageType = protobuf_message_type,
                Message = ByteString.CopyFrom(encoded, 0, encoded.Length)
            };
            return risRequest;
        }
    }
}
