/*
 * Timing message tagged "TU" that reports one car's top speed at a speed trap: the last speed, the
 * best speed, and the lap on which the best was set. It carries a subset of what
 * SpeedTrapCrossingMessage carries, with no crossing time, lap number or first-lap flag. Each
 * property reads and writes a private field.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("TU")]
    public class TopSpeedResultsUpdateMessage : BaseTimingMessage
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

        private string myCarID;
        private string mySpeedSectorName;
        private double myLastSpeed;
        private double myBestSpeed;
        private int myBestLapIn;

        #endregion

        #region Public Properties

        [System.Text.Json.Serialization.JsonPropertyName("cid")]
        public string CarID
        {
            get { return myCarID; }
            set { myCarID = value; }
        }

        /// <summary>
        /// The key here is "stn", while SpeedTrapCrossingMessage writes its trap name as "n", so
        /// the two messages cannot share one key mapping.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("stn")]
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

        /// <summary>
        /// An int that gives the lap on which BestSpeed was set.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("bli")]
        public int BestLapIn
        {
            get { return myBestLapIn; }
            set { myBestLapIn = value; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Neither constructor names a base constructor, so both call the base's parameterless one.
        /// This one leaves strings null and numbers 0.
        /// </summary>
        public TopSpeedResultsUpdateMessage()
        {
        }

        /// <summary>
        /// Copies the five values straight into the fields; none are checked or rounded.
        /// </summary>
        public TopSpeedResultsUpdateMessage(string aCarID, string aSpeedTrapName, double aLastSpeed, double aBestSpeed, int aBestLapIn)
        {
            myCarID = aCarID;
            mySpeedSectorName = aSpeedTrapName;
            myLastSpeed = aLastSpeed;
            myBestSpeed = aBestSpeed;
            myBestLapIn = aBestLapIn;
        }

        #endregion
    }
}
