/*
 * Carries a periodic track snapshot for the message type tagged "HB": track status, laps and time
 * to go, session time, time of day, and green, yellow and red times. IsValidForTimeCorrelation is
 * a getter-only auto-property, so only a constructor can set it. It starts true, and only the
 * six-argument constructor can make it false, which the four-argument constructor does while also
 * setting the time of day to -1. Overloads that omit the colour times leave them at 0. ToString
 * reports the status, laps to go, time to go and session time only.
 */
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication;
using BrivoVik.Core.Definitions.Enums;
// ReSharper disable InconsistentNaming

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("HB")]
	public class HeartbeatMessage : BaseTimingMessage, ISessionTimeMessage
	{
		
		#region Fields
		
		protected eTrackStatus myTrackStatus;

		protected int myLapsToGo;

		protected double myTimeToGo;

		/// <summary>
		/// Backing field for SessionTime, serialized as "st".
		/// </summary>
		protected double myRaceTime;

		protected double myTimeOfDay;
		
		protected double myGreenTime;

		protected double myYellowTime;
		
		protected double myRedTime;
		
		#endregion
		
		
		#region Get/Set

		[JsonPropertyName("ts")]
		public eTrackStatus TrackStatus {
			get { return myTrackStatus; }
			set { myTrackStatus = value; }
		}

		[JsonPropertyName("ttg")]
		public double TimeToGo {
			get { return myTimeToGo; }
			set { myTimeToGo = value; }
		}

		[JsonPropertyName("st")]
		public double SessionTime {
			get { return myRaceTime; }
			set { myRaceTime = value; }
		}

		[JsonPropertyName("gt")]
		public double GreenTime {
			get { return myGreenTime; }
			set { myGreenTime = value; }
		}

		[JsonPropertyName("yt")]
		public double YellowTime {
			get { return myYellowTime; }
			set { myYellowTime = value; }
		}

		[JsonPropertyName("rt")]
		public double RedTime {
			get { return myRedTime; }
			set { myRedTime = value; }
		}

		[JsonPropertyName("tod")]
		public double TimeOfDay {
			get { return myTimeOfDay; }
			set { myTimeOfDay = value; }
		}

		[JsonPropertyName("ltg")]
		public int LapsToGo {
			get { return myLapsToGo; }
			set { myLapsToGo = value; }
		}

		/// <summary>
		/// Kept out of JSON and fixed at true.
		/// </summary>
		[JsonIgnore]
		public bool ValidForReplayTimeCalculation => true;

		/// <summary>
		/// Read-only, so System.Text.Json deserialization cannot set it and leaves it at the
		/// initializer's true.
		/// </summary>
		public bool IsValidForTimeCorrelation { get; } = true;
		
		#endregion
		
		#region Constructors
		
		public HeartbeatMessage() {}

		/// <summary>
		/// For feeds that give no time of day: it is -1 (unknown), so the message is not used to
		/// correlate session time and time of day.
		/// </summary>
		public HeartbeatMessage(eTrackStatus aTrackStatus, int aLapsToGo, double aTimeToGo, double aRaceTime) : this(aTrackStatus, aLapsToGo, aTimeToGo, aRaceTime, -1, false)
		{
		}

		/// <summary>
		/// Sets the time of day but no colour times, which stay 0; correlation stays true.
		/// </summary>
		public HeartbeatMessage(eTrackStatus aTrackStatus, int aLapsToGo, double aTimeToGo, double aRaceTime, double aTimeOfDay)
		{
			myTrackStatus = aTrackStatus;
			myLapsToGo = aLapsToGo;
			myTimeToGo = aTimeToGo;
			myRaceTime = aRaceTime;
			myTimeOfDay = aTimeOfDay;
			IsValidForTimeCorrelation = true;
		}

		/// <summary>
		/// The only overload that sets the green, yellow and red times; correlation is always true
		/// here.
		/// </summary>
		public HeartbeatMessage(eTrackStatus aTrackStatus, int aLapsToGo, double aTimeToGo, double aRaceTime, double aTimeOfDay, double aGreenTime, double aYellowTime, double aRedTime)
		{
			myTrackStatus = aTrackStatus;
			myLapsToGo = aLapsToGo;
			myTimeToGo = aTimeToGo;
			myRaceTime = aRaceTime;
			myTimeOfDay = aTimeOfDay;
			myGreenTime = aGreenTime;
			myYellowTime = aYellowTime;
			myRedTime = aRedTime;
			IsValidForTimeCorrelation = true;
		}

		/// <summary>
		/// The only overload that takes the correlation flag; the colour times remain 0. The
		/// four-argument constructor chains here with a time of day of -1 and a flag of false.
		/// </summary>
		public HeartbeatMessage(eTrackStatus aTrackStatus, int aLapsToGo, double aTimeToGo, double aRaceTime, double aTimeOfDay, bool aIsValidForTimeCorrelation)
		{
			myTrackStatus = aTrackStatus;
			myLapsToGo = aLapsToGo;
			myTimeToGo = aTimeToGo;
			myRaceTime = aRaceTime;
			myTimeOfDay = aTimeOfDay;
			IsValidForTimeCorrelation = aIsValidForTimeCorrelation;
		}

		public override string ToString()
		{
			// Leaves out the time of day and the colour times; the numbers are formatted with the
			// current culture.
			return "HEARTBEAT --> Track Status: " + myTrackStatus.ToString() + "; Laps To Go: " + myLapsToGo.ToString() + "; Time To Go: " +
				   myTimeToGo.ToString() + "; Race Time: " + myRaceTime.ToString();
		}
		
		#endregion

		#region Methods
		
		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}
		#endregion

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}
	}
}
