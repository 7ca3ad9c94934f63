/*
 * Carries a car's pit entry for the message type tagged "$PI": car ID, session and day times, lap
 * number and a flag to force a pit-in on race sessions. SessionTime reads myTimeInSession and has
 * no setter. Every other constructor chains to the three-argument form, which sets the car and
 * both times. The two-argument form passes -1 as the day time, and the longer forms then add the
 * flag and the lap number, which otherwise stays 0.
 */
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("$PI")]
	public class PitInMessage : BaseTimingMessage, ISessionTimeMessage
	{
		
		#region Fields
		
		protected string myCarID;

		protected double myTimeInSession;
		
		protected double myTimeInDay;

		protected int myLapNumber;
		
		#endregion
		
		#region Get/Set
		[JsonPropertyName("cid")]
		public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("tis")]
		public double TimeInSession {
			get { return myTimeInSession; }
			set { myTimeInSession = value; }
		}

		[JsonPropertyName("ln")]
		public int LapNumber
		{
			get { return myLapNumber; }
			set { myLapNumber = value; }
		}

		[JsonPropertyName("tid")]
		public double TimeInDay
		{
			get { return myTimeInDay; }
			set { myTimeInDay = value; }
		}

		[JsonPropertyName("fpis")]
		public bool ForcePitInOnRaceSessions { get; set; }
		
		/// <summary>
		/// A getter-only view of the "tis" value, so setting TimeInSession changes it too.
		/// </summary>
		public double SessionTime => myTimeInSession;

		public bool ValidForReplayTimeCalculation => true;

		#endregion
		
		#region Constructors

		public PitInMessage() {}
		public PitInMessage(string aCarID, double aTimeInSession, double aTimeInDay) {
			myCarID = aCarID;
			myTimeInSession = aTimeInSession;
			myTimeInDay = aTimeInDay;
		}

		/// <summary>
		/// For feeds that give no time of day: the day time is -1 (unknown).
		/// </summary>
		public PitInMessage(string aCarID, double aTimeInSession) : this(aCarID, aTimeInSession, -1) {
		}

		public PitInMessage(string aCarID, double aTimeInSession, double aTimeInDay, bool forcePitInOnRaceSessions) : this(aCarID, aTimeInSession, aTimeInDay) {
			ForcePitInOnRaceSessions = forcePitInOnRaceSessions;
		}

		/// <summary>
		/// Runs the three-argument constructor first and then sets the flag and the lap through
		/// their properties.
		/// </summary>
		public PitInMessage(string aCarID, double aTimeInSession, double aTimeInDay, int aLapNumber, bool forcePitInOnRaceSessions) : this(aCarID, aTimeInSession, aTimeInDay) {
			ForcePitInOnRaceSessions = forcePitInOnRaceSessions;
			LapNumber = aLapNumber;
		}
		#endregion

		#region Methods
		
		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}
		#endregion

	}
}
