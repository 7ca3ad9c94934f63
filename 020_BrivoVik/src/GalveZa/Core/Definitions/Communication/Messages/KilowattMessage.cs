/*
 * Carries a car ID, session time, time of day and an integer power mode for the message type
 * tagged "$KW", each under a short JSON name. Although it holds a session time, this class does
 * not declare ISessionTimeMessage the way the pit messages do.
 */
using System.Text.Json.Serialization;
using System.Text.Json;
namespace GalveZa.Core.Definitions.Communication.Messages
{

	[TimingMessage("$KW")]
	public class KilowattMessage : BaseTimingMessage
	{
		
		#region Fields
		
		protected string myCarID;

		protected double myTimeInSession;

		protected double myTimeInDay;

		/// <summary>
		/// A plain integer; this class neither checks nor converts its value.
		/// </summary>
		protected int myPowerMode;
		
		#endregion
		
		
		#region Get/Set

		[JsonPropertyName("cid")]
		public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("tis")]
		public double TimeInSession
		{
			get { return myTimeInSession; }
			set { myTimeInSession = value; }
		}

		[JsonPropertyName("tid")]
		public double TimeInDay
		{
			get { return myTimeInDay; }
			set { myTimeInDay = value; }
		}

		[JsonPropertyName("pm")]
		public int PowerMode {
			get { return myPowerMode; }
			set { myPowerMode = value; }
		}
		#endregion
		
		
		#region Constructors
		
		public KilowattMessage() {}

		/// <summary>
		/// Copies all four arguments into the fields unchanged; a null car ID is kept.
		/// </summary>
		public KilowattMessage(string aCarID, double aTimeInSession, double aTimeInDay, int aPowerMode)
		{
			myCarID = aCarID;
			myTimeInSession = aTimeInSession;
			myTimeInDay = aTimeInDay;
			myPowerMode = aPowerMode;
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
