/*
 * Base class of every timing message shown: it stamps each message with a time and declares the
 * text serialize and deserialize pair, while TimingMessageAttribute tags each message class with a
 * short type code.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	public abstract class BaseTimingMessage
	{
        [JsonPropertyName("mt")]
        public DateTime MessageTime { get; set; }

        public BaseTimingMessage()
        {
            // Local time of construction; deserialization replaces it whenever the payload carries
            // "mt".
            MessageTime = DateTime.Now;
        }

        public BaseTimingMessage(DateTime messageTime)
        {
            MessageTime = messageTime;
        }
        public abstract string SerializeMessage();
		public abstract bool DeserializeMessage(string[] messageParams);
	}

    public class TimingMessageAttribute : Attribute
    {
        public string MessageIdentifier { get; }

        public TimingMessageAttribute(string aMessageIdentifier)
        {
            MessageIdentifier = aMessageIdentifier;
        }
    }
}
