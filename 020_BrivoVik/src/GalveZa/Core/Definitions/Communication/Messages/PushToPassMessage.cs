/*
 * Carries a car's push-to-pass state for the message type tagged "$P2P". Every value except the
 * car ID is nullable, so a message can hold just the values a source supplies while the rest stay
 * null. The three-argument constructor sets the car, session time and remaining count; the
 * five-argument one also sets the count for the current event and the active flag.
 */
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("$P2P")]
	public class PushToPassMessage : BaseTimingMessage
	{
		
		#region Fields
		
		protected string myCarID;

		protected double? myTimeInSession;

		protected int? myRemainingPushToPass;

		[JsonPropertyName("cid")]
		public string CarID {
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("tis")]
		public double? TimeInSession {
			get { return myTimeInSession; }
			set { myTimeInSession = value; }
		}

		[JsonPropertyName("rpp")]
		public int? RemainingPushToPass {
			get { return myRemainingPushToPass; }
			set { myRemainingPushToPass = value; }
		}

		/// <summary>
		/// Left null by the three-argument constructor.
		/// </summary>
		[JsonPropertyName("rppice")]
		public int? RemainingPushToPassInCurrentEvent { get; set; }

		[JsonPropertyName("ppa")]
		public bool? PushToPassActive { get; set; }
		
		#endregion
		
		
		#region Constructors

		
		public PushToPassMessage() { }

		public PushToPassMessage(string aCarId, double? aTimeInSession, int? aRemainingPushToPass)
		{
			myCarID = aCarId;
			myTimeInSession = aTimeInSession;
			myRemainingPushToPass = aRemainingPushToPass;
		}

		/// <summary>
		/// Assigns through the properties rather than the fields; the result is the same, because
		/// the accessors only store the value.
		/// </summary>
		public PushToPassMessage(string carID, double? timeInSession, int? remainingPushToPass, int? remainingPushToPassInCurrentEvent, bool? pushToPassActive)
		{
			CarID = carID;
			TimeInSession = timeInSession;
			RemainingPushToPass = remainingPushToPass;
			RemainingPushToPassInCurrentEvent = remainingPushToPassInCurrentEvent;
			PushToPassActive = pushToPassActive;
		}

		#endregion


		#region Methods

		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}
		#endregion
	}
}
