/*
 * Timing message tagged "$SR" that reports one car's result in one sector: the last and best
 * sector times, the lap on which the best was set, and the last elapsed time. Each property reads
 * and writes its own private field, and System.Text.Json uses the short key in each
 * JsonPropertyName. The parameterless constructor leaves both strings null and all numbers 0. The
 * full constructor fills every field in one call.
 */
using System;
using BrivoVik.Core.Definitions.Enums;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("$SR")]
    public class SectorTimeResultsUpdateMessage : BaseTimingMessage
    {
        public override string SerializeMessage()
        {
            throw new NotImplementedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotImplementedException();
        }

        
        #region Private Members

        /// <summary>
        /// These fields are private, so subclasses and serializers can reach the values only
        /// through the properties below.
        /// </summary>
        private string myCarID;
        private string mySectorName;
        private double myLastSectorTime;
        private double myBestSectorTime;
        private int myBestLapIn;
        private double myLastElapsedTime;

        #endregion

        #region Public Properties

        [System.Text.Json.Serialization.JsonPropertyName("cid")]
        public string CarID
        {
            get { return myCarID; }
            set { myCarID = value; }
        }

        [System.Text.Json.Serialization.JsonPropertyName("sn")]
        public string SectorName
        {
            get { return mySectorName; }
            set { mySectorName = value; }
        }

        [System.Text.Json.Serialization.JsonPropertyName("lst")]
        public double LastSectorTime
        {
            get { return myLastSectorTime; }
            set { myLastSectorTime = value; }
        }

        [System.Text.Json.Serialization.JsonPropertyName("bst")]
        public double BestSectorTime
        {
            get { return myBestSectorTime; }
            set { myBestSectorTime = value; }
        }

        /// <summary>
        /// An int, unlike the time values. It names the lap on which BestSectorTime was set.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("bli")]
        public int BestLapIn
        {
            get { return myBestLapIn; }
            set { myBestLapIn = value; }
        }

        [System.Text.Json.Serialization.JsonPropertyName("let")]
        public double LastElapsedTime
        {
            get { return myLastElapsedTime; }
            set { myLastElapsedTime = value; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// No fields are set here: CarID and SectorName stay null and the numbers stay 0 until the
        /// properties are assigned.
        /// </summary>
        public SectorTimeResultsUpdateMessage()
        {
        }

        /// <summary>
        /// Sets all six fields in the order the parameters are given. Nothing is checked, so null
        /// names and negative times are stored as they are.
        /// </summary>
        public SectorTimeResultsUpdateMessage(string aCarID, string aSectorName, double aLastSectorTime, double aBestSectorTime, int aBestLapIn, double aLastElapsedTime)
        {
            myCarID = aCarID;
            mySectorName = aSectorName;
            myLastSectorTime = aLastSectorTime;
            myBestSectorTime = aBestSectorTime;
            myBestLapIn = aBestLapIn;
            myLastElapsedTime = aLastElapsedTime;
        }

        #endregion
    }
}
