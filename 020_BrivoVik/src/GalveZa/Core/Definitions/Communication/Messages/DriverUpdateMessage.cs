/*
 * Carries a car ID, driver index, last name and session time for the message type tagged "DU",
 * each under a short JSON property name. The session time is stored in myRaceTime and is read and
 * written through SessionTime. ValidForReplayTimeCalculation is fixed at true.
 */
using System;
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("DU")]
	public class DriverUpdateMessage : BaseTimingMessage, ISessionTimeMessage
	{
		protected string myCarID;

		protected int myDriverIndex;

		protected string myLastName;

		/// <summary>
		/// Backing store for SessionTime, serialized as "st"; it stays 0 when the three-argument
		/// constructor is used.
		/// </summary>
		protected double myRaceTime;

		[JsonPropertyName("cid")]
		public string CarID {
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("di")]
		public int DriverIndex {
			get { return myDriverIndex; }
			set { myDriverIndex = value; }
		}

		[JsonPropertyName("ln")]
		public string LastName {
			get { return myLastName; }
			set { myLastName = value; }
		}

		[JsonPropertyName("st")]
		public double SessionTime {
			get { return myRaceTime; }
			set { myRaceTime = value; }
		}

		/// <summary>
		/// Getter-only, so every instance reports true and nothing can change it.
		/// </summary>
		public bool ValidForReplayTimeCalculation => true;

		public DriverUpdateMessage() {}

		/// <summary>
		/// Leaves the session time at its default of 0.
		/// </summary>
		public DriverUpdateMessage(string aCarID, int aDriverIndex, string aLastName)
		{
			myCarID = aCarID;
			myDriverIndex = aDriverIndex;
			myLastName = aLastName;
		}

		public DriverUpdateMessage(string aCarID, int aDriverIndex, string aLastName, double aRaceTime)
		{
			myCarID = aCarID;
			myDriverIndex = aDriverIndex;
			myLastName = aLastName;
			myRaceTime = aRaceTime;
		}

		public override string SerializeMessage() {
			throw new NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new NotImplementedException();
		}
	}
}
