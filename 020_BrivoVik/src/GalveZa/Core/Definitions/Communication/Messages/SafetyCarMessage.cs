/*
 * Carries a safety car's crossing of a timeline for the message type tagged "$SC": the car number,
 * the timeline number, the crossing session time and time of day, and three flags for pit-in,
 * being in the pit lane and IsLeMans. The fields are private, so subclasses reach them only
 * through the public properties. Both constructors set the same six values; the seven-argument one
 * also sets IsLeMans, which otherwise stays false.
 */
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{

	[TimingMessage("$SC")]
	public class SafetyCarMessage : BaseTimingMessage
	{
		
		#region Fields
		
		private string mySafetyCarNumber;

		private string myTimelineNumber;

		private double myTimelineCrossingSessionTime;

		private double myTimelineCrossingTimeOfDay;

		private bool myIsPitIn;

		private bool myIsInPitLane;

		/// <summary>
		/// False unless the seven-argument constructor or the setter sets it.
		/// </summary>
		private bool myIsLeMans;
		
		#endregion
		
		
		#region Get/Set

		/// <summary>
		/// Held as a string, so a car number keeps leading zeros or letters exactly as given.
		/// </summary>
		[JsonPropertyName("scn")]
		public string SafetyCarNumber
		{
			get { return mySafetyCarNumber; }
			set { mySafetyCarNumber = value; }
		}

		[JsonPropertyName("tn")]
		public string TimelineNumber
		{
			get { return myTimelineNumber; }
			set { myTimelineNumber = value; }
		}

		[JsonPropertyName("tcst")]
		public double TimelineCrossingSessionTime
		{
			get { return myTimelineCrossingSessionTime; }
			set { myTimelineCrossingSessionTime = value; }
		}

		[JsonPropertyName("tctod")]
		public double TimelineCrossingTimeOfDay
		{
			get { return myTimelineCrossingTimeOfDay; }
			set { myTimelineCrossingTimeOfDay = value; }
		}

		[JsonPropertyName("ipi")]
		public bool IsPitIn
		{
			get { return myIsPitIn; }
			set { myIsPitIn = value; }
		}

		[JsonPropertyName("iipl")]
		public bool IsInPitLane
		{
			get { return myIsInPitLane; }
			set { myIsInPitLane = value; }
		}

		[JsonPropertyName("ilm")]
		public bool IsLeMans
		{
			get { return myIsLeMans; }
			set { myIsLeMans = value; }
		}

		#endregion
		
		#region Constructors

		public SafetyCarMessage() { }

		/// <summary>
		/// aIsInPit goes to IsInPitLane and aIsPitIn to IsPitIn; the parameters put the pit-lane
		/// flag first although the fields list pit-in first, so callers must pass them in this
		/// order.
		/// </summary>
		public SafetyCarMessage(string aSafetyCarNumber, string aTimelineNumber, double aTimelineCrossingSessionTime, double aTimelineCrossingTimeOfDay, bool aIsInPit, bool aIsPitIn)
		{
			mySafetyCarNumber = aSafetyCarNumber;
			myTimelineNumber = aTimelineNumber;
			myTimelineCrossingSessionTime = aTimelineCrossingSessionTime;
			myTimelineCrossingTimeOfDay = aTimelineCrossingTimeOfDay;
			myIsInPitLane = aIsInPit;
			myIsPitIn = aIsPitIn;
		}

		public SafetyCarMessage(string aSafetyCarNumber, string aTimelineNumber, double aTimelineCrossingSessionTime, double aTimelineCrossingTimeOfDay, bool aIsInPit, bool aIsPitIn, bool aIsLeMans)
		{
			mySafetyCarNumber = aSafetyCarNumber;
			myTimelineNumber = aTimelineNumber;
			myTimelineCrossingSessionTime = aTimelineCrossingSessionTime;
			myTimelineCrossingTimeOfDay = aTimelineCrossingTimeOfDay;
			myIsInPitLane = aIsInPit;
			myIsPitIn = aIsPitIn;
			myIsLeMans = aIsLeMans;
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
