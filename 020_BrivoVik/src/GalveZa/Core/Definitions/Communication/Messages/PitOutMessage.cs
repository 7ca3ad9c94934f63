/*
 * Carries a car's pit exit for the message type tagged "$PO": car ID, the session time and time of
 * day at exit, and the pit time. SessionTime returns the exit session time, and
 * ValidForReplayTimeCalculation is fixed at true. The two-argument constructor chains to the full
 * one with -1 for both the pit time and the time of day.
 */
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication;

namespace GalveZa.Core.Definitions.Communication.Messages
{

	[TimingMessage("$PO")]
	public class PitOutMessage : BaseTimingMessage, ISessionTimeMessage
	{
		
		#region Fields
		
		protected string myCarID;

		protected double myTimeOutSession;
		
		protected double myTimeOutDay;

		protected double myPitTime;
		
		#endregion
		
		
		#region Get/Set

		[JsonPropertyName("cid")]
		public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("tos")]
		public double TimeOutSession {
			get { return myTimeOutSession; }
			set { myTimeOutSession = value; }
		}

		/// <summary>
		/// Serialized as "tod", the same name HeartbeatMessage uses for its time of day.
		/// </summary>
		[JsonPropertyName("tod")]
		public double TimeOutDay
		{
			get { return myTimeOutDay; }
			set { myTimeOutDay = value; }
		}

		[JsonPropertyName("pt")]
		public double PitTime {
			get { return myPitTime; }
			set { myPitTime = value; }
		}
		
		public double SessionTime => myTimeOutSession;
		
		public bool ValidForReplayTimeCalculation => true;
		
		#endregion
		
		#region Constructors

		public PitOutMessage() {}

		/// <summary>
		/// The parameter order is car, session time, pit time, day time, which differs from the
		/// field order; swapping the last two arguments would store the pit time as the day time.
		/// </summary>
		public PitOutMessage(string aCarID, double aTimeOutSession, double aPitTime, double aTimeOutDay) {
			myCarID = aCarID;
			myTimeOutSession = aTimeOutSession;
			myPitTime = aPitTime;
			myTimeOutDay = aTimeOutDay;
		}

		/// <summary>
		/// For feeds that give neither pit time nor time of day: both are -1 (unknown).
		/// </summary>
		public PitOutMessage(string aCarID, double aTimeOutSession) : this(aCarID, aTimeOutSession, -1, -1) {
		}

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}
		#endregion
	}
}
