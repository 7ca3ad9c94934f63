/*
 * Carries an event name, serialized as "en", for the message type tagged "EV".
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("EV")]
	public class EventMessage : BaseTimingMessage
	{
		[JsonPropertyName("en")]
		public string EventName { get; set; }

		public EventMessage() {}

		/// <summary>
		/// Hands messageTime to the base constructor; the parameterless constructor leaves that
		/// value to the base class.
		/// </summary>
		public EventMessage(string anEventName, DateTime messageTime) : base(messageTime) {
			EventName = anEventName;
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new NotImplementedException();
		}

		public override string SerializeMessage() {
			throw new NotImplementedException();
		}
	}
}
