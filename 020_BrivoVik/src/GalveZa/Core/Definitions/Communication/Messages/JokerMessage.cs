/*
 * Carries a car ID and a lap number, serialized as "cid" and "ln", for the message type tagged
 * "JK".
 */
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("JK")]
	public class JokerMessage : BaseTimingMessage
	{
		protected string myCarID;
        protected int myLapNumber;

		[JsonPropertyName("cid")]
		public string CarID {
			get { return myCarID; }
			set { myCarID = value; }
		}

        [JsonPropertyName("ln")]
        public int LapNumber {
	        get { return myLapNumber; }
	        set { myLapNumber = value; }
        }

		public JokerMessage() {}

		/// <summary>
		/// Sets both values. The parameterless constructor leaves the car ID null and the lap at 0
		/// until a caller or the deserializer fills them.
		/// </summary>
		public JokerMessage(string aCarId, int aLapNumber) {
			myCarID = aCarId;
            myLapNumber = aLapNumber;
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}
	}
}
