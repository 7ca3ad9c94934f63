/*
 * Carries one car's lap results for the message type tagged "LU": lap count, last and best lap
 * time, the lap in which the best time came, and the last elapsed time. SessionTime is a read-only
 * alias of LastElapsedTime and is excluded from JSON, so the value appears only once, as "let".
 * The four-argument constructor chains to the six-argument one with -1 for the best lap and the
 * elapsed time, so SessionTime is -1 for such messages.
 */
using System.Text.Json.Serialization;
namespace GalveZa.Core.Definitions.Communication.Messages
{

	[TimingMessage("LU")]
	public class LaptimeResultsUpdateMessage : BaseTimingMessage
	{
		
		#region Fields
		
		private string myCarID;

		private int myNumberOfLaps;

		private double myLastLaptime;

		private double myBestLaptime;

		/// <summary>
		/// The lap number of the best time; -1 when the four-argument constructor is used.
		/// </summary>
		private int myBestLapIn;

		private double myLastElapsedTime;
		
		#endregion
		
		
		#region Get/Set

		[JsonPropertyName("cid")]
		public string CarID {
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("nl")]
		public int NumberOfLaps {
			get { return myNumberOfLaps; }
			set { myNumberOfLaps = value; }
		}

		[JsonPropertyName("llt")]
		public double LastLaptime {
			get { return myLastLaptime; }
			set { myLastLaptime = value; }
		}

		[JsonPropertyName("blt")]
		public double BestLaptime {
			get { return myBestLaptime; }
			set { myBestLaptime = value; }
		}

		[JsonPropertyName("bli")]
		public int BestLapIn {
			get { return myBestLapIn; }
			set { myBestLapIn = value; }
		}
		
		[JsonPropertyName("let")]
		public double LastElapsedTime {
			get { return myLastElapsedTime; }
			set { myLastElapsedTime = value; }
		}
		
		/// <summary>
		/// Example: after new LaptimeResultsUpdateMessage("7", 12, 91.2, 90.8) this returns -1;
		/// with the six-argument form and an elapsed time of 1100.5 it returns 1100.5.
		/// </summary>
		[JsonIgnore]
		public double SessionTime => LastElapsedTime;
		
		#endregion
		
		
		#region Constructors
		public LaptimeResultsUpdateMessage() {}

		/// <summary>
		/// Without the lap the best time was set in and the last elapsed time: both are -1 (unknown).
		/// </summary>
		public LaptimeResultsUpdateMessage(string aCarID, int aNumberOfLaps, double aLastLaptime, double aBestLaptime) : this(aCarID, aNumberOfLaps, aLastLaptime, aBestLaptime, -1, -1) {
		}

		/// <summary>
		/// Each argument goes to its own field, so the order of the assignments has no effect.
		/// </summary>
		public LaptimeResultsUpdateMessage(string aCarID, int aNumberOfLaps, double aLastLaptime, double aBestLaptime, int aBestLapIn, double aLastElapsedTime) {
			myCarID = aCarID;
			myNumberOfLaps = aNumberOfLaps;
			myLastElapsedTime = aLastElapsedTime;
			myLastLaptime = aLastLaptime;
			myBestLaptime = aBestLaptime;
			myBestLapIn = aBestLapIn;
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
