/*
 * Timing message tagged "$SZ" that carries one car's result at a lap: the result time, the elapsed
 * time, the lap number, and whether it is a race result.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("$SZ")]
    public class SessionResultsUpdateMessage : BaseTimingMessage
	{
	    public override string SerializeMessage()
	    {
	        throw new NotImplementedException();
	    }

	    public override bool DeserializeMessage(string[] messageParams)
	    {
	        throw new NotImplementedException();
	    }

        #region MEMBERS

        /// <summary>
        /// Protected backing field for IsRaceResultMessage, so subclasses can set it directly.
        /// </summary>
        protected bool myIsRaceResultMessage;

		#endregion

		#region PROPERTIES

        [System.Text.Json.Serialization.JsonPropertyName("rt")]
		public double ResultTime { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("et")]
		public double ElapsedTime { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("ln")]
		public int LapNumber { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("cid")]
		public string CarID { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("irrm")]
		public bool IsRaceResultMessage
		{
			get { return myIsRaceResultMessage; }
			set { myIsRaceResultMessage = value; }
		}

		#endregion

		#region CONSTRUCTOR

		public SessionResultsUpdateMessage()
			: base()
		{	
		}

        /// <summary>
        /// The parameter order differs from the property order. For example, (true, "7", 12, 95.3,
        /// 3600.0) gives IsRaceResultMessage true, CarID "7", LapNumber 12, ResultTime 95.3 and
        /// ElapsedTime 3600.0.
        /// </summary>
        public SessionResultsUpdateMessage(bool aIsRaceResultMessage, string aCarID, int aLapNumber, double aTime, double anElapsedTime)
            : base()
        {
            myIsRaceResultMessage = aIsRaceResultMessage;
			CarID = aCarID;
			ResultTime = aTime;
			ElapsedTime = anElapsedTime;
			LapNumber = aLapNumber;
        }

		#endregion
    }
}
