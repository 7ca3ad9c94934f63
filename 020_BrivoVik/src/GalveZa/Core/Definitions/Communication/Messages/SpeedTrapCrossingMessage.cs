/*
 * Timing message tagged "$SP" that records one car passing a speed trap: the last and best speeds,
 * the lap on which the best was set, the time of crossing, the lap number, and a flag that lets
 * the first lap count as best. SessionTime is a read-only alias of the time of crossing that JSON
 * ignores, so that time is written once, as "toc". The lap number starts at -1 and only the
 * eight-argument constructor or the setter changes it.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("$SP")]
	public class SpeedTrapCrossingMessage : BaseTimingMessage
	{
	    public override string SerializeMessage()
	    {
	        throw new NotImplementedException();
	    }

	    public override bool DeserializeMessage(string[] messageParams)
	    {
	        throw new NotImplementedException();
	    }

		#region PROPERTIES

		/// <summary>
		/// The private fields are declared here, among the properties. Their values can only be
		/// reached through the properties.
		/// </summary>
		private string myCarID;
        private string mySpeedSectorName;
        private double myLastSpeed;
        private double myBestSpeed;
        private int myBestLapIn;
        private double myTimeOfCrossing;

        [System.Text.Json.Serialization.JsonPropertyName("cid")]
        public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

        [System.Text.Json.Serialization.JsonPropertyName("n")]
        public string SpeedTrapName
		{
            get { return mySpeedSectorName; }
            set { mySpeedSectorName = value; }
		}

        [System.Text.Json.Serialization.JsonPropertyName("ls")]
        public double LastSpeed
		{
            get { return myLastSpeed; }
            set { myLastSpeed = value; }
		}

        [System.Text.Json.Serialization.JsonPropertyName("bs")]
        public double BestSpeed
		{
            get { return myBestSpeed; }
            set { myBestSpeed = value; }
		}

        [System.Text.Json.Serialization.JsonPropertyName("bli")]
        public int BestLapIn
		{
            get { return myBestLapIn; }
            set { myBestLapIn = value; }
		}

        [System.Text.Json.Serialization.JsonPropertyName("toc")]
        public double TimeOfCrossing
		{
            get { return myTimeOfCrossing; }
            set { myTimeOfCrossing = value; }
		}

        /// <summary>
        /// An auto-property that both constructors set from their last argument. The parameterless
        /// constructor leaves it false.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("aflb")]
        public bool AllowFirstLapAsBest { get; set; }

        /// <summary>
        /// Its field myLapNumber is declared further down, with the constructors.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("ln")]
        public int LapNumber
        {
            get { return myLapNumber; }
            set { myLapNumber = value; }
        }

        [System.Text.Json.Serialization.JsonIgnore]
        public double SessionTime
        {
            // Reads the same field as TimeOfCrossing, so the two always match. There is no setter,
            // so set TimeOfCrossing instead.
            get { return myTimeOfCrossing; }
        }

        #endregion

        #region CONSTRUCTOR

        /// <summary>
        /// -1 is the value that stays unless a lap number is given. It is protected, so subclasses
        /// can set it.
        /// </summary>
        protected int myLapNumber = -1;

        public SpeedTrapCrossingMessage()
			: base()
		{	
		}

        /// <summary>
        /// This overload takes no lap number, so LapNumber stays -1. For example, ("12", "T1",
        /// 301.5, 305.0, 4, 1800.0, false) gives LapNumber -1 and BestLapIn 4.
        /// </summary>
        public SpeedTrapCrossingMessage(string aCarID, string aSpeedTrapName, double aLastSpeed, double aBestSpeed, int aBestLapIn, double aTimeOfCrossing, bool anAllowFirstLapAsBest)
			: base()
		{
			myCarID = aCarID;
            mySpeedSectorName = aSpeedTrapName;
            myLastSpeed = aLastSpeed;
            myBestSpeed = aBestSpeed;
            myBestLapIn = aBestLapIn;
            myTimeOfCrossing = aTimeOfCrossing;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
		}

        /// <summary>
        /// The lap number comes right after aLastSpeed. The two overloads take different numbers of
        /// arguments, so a call always matches only one of them.
        /// </summary>
        public SpeedTrapCrossingMessage(string aCarID, string aSpeedTrapName, double aLastSpeed, int aLapNumber, double aBestSpeed, int aBestLapIn, double aTimeOfCrossing, bool anAllowFirstLapAsBest)
            : base()
        {
            myCarID = aCarID;
            mySpeedSectorName = aSpeedTrapName;
            myLastSpeed = aLastSpeed;
            myLapNumber = aLapNumber;
            myBestSpeed = aBestSpeed;
            myBestLapIn = aBestLapIn;
            myTimeOfCrossing = aTimeOfCrossing;
            AllowFirstLapAsBest = anAllowFirstLapAsBest;
        }
		#endregion
    }
}
