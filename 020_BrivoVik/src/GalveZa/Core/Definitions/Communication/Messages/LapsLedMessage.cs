/*
 * Carries a car ID and a count of laps led, serialized as "cid" and "ll", for the message type
 * tagged "LL".
 */
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("LL")]
	public class LapsLedMessage : BaseTimingMessage
	{
		[JsonPropertyName("cid")]
		public string CarId {get; set; }

		[JsonPropertyName("ll")]
		public int LapsLed {get; set; }

		public LapsLedMessage()
		{
			
		}

		/// <summary>
		/// Assigns through the auto-properties with no range check, so a negative count is kept as
		/// given.
		/// </summary>
		public LapsLedMessage(string carId, int lapsLed)
		{
			CarId = carId;
			LapsLed = lapsLed;
		}

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}
	}
}
