/*
 * Describes one competitor under code "CA": ID, number, transponder, status, category, team, car
 * make, colour and report name. Two constructors fill it, and the shorter one defaults the colour
 * to Color.Empty and the report name to the competitor ID. Clone copies every field through the
 * longer constructor. CompetitorMessageComparer matches messages by CompetitorID alone, so two
 * messages with the same ID but different numbers or teams count as the same competitor.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("CA")]
	public class CompetitorMessage : BaseTimingMessage
	{
		#region Variables
		protected string myCompetitorID;
		protected string myCompetitorNumber;
		protected int myTransponderNumber;
		protected string myDriverFirstName;
		protected string myDriverLastName;
		protected int myStatus;
		protected string myCategoryID;
		protected string myTeamName;
		protected string myCarMake;
		#endregion

		#region Properties
		[JsonPropertyName("cid")]
		public string CompetitorID
		{
			get { return myCompetitorID; }
			set { myCompetitorID = value; }
		}

		[JsonPropertyName("cn")]
		public string CompetitorNumber
		{
			get { return myCompetitorNumber; }
			set { myCompetitorNumber = value; }
		}

		[JsonPropertyName("tn")]
		public int TransponderNumber
		{
			get { return myTransponderNumber; }
			set { myTransponderNumber = value; }
		}

		[JsonPropertyName("tm")]
		public string TeamName
		{
			get { return myTeamName; }
			set { myTeamName = value; }
		}

		[JsonPropertyName("cm")]
		public string CarMake
		{
			get { return myCarMake; }
			set { myCarMake = value; }
		}

		[JsonPropertyName("s")]
		public int Status
		{
			get { return myStatus; }
			set { myStatus = value; }
		}

		[JsonPropertyName("ctid")]
		public string CategoryID
		{
			get { return myCategoryID; }
			set { myCategoryID = value; }
		}

        /// <summary>
        /// Color.Empty is the default both here and in the shorter constructor.
        /// </summary>
        [JsonPropertyName("cc")]
        public Color CarColour { get; set; } = Color.Empty;

        /// <summary>
        /// When the shorter constructor builds the message, this equals the competitor ID.
        /// </summary>
        [JsonPropertyName("rn")]
        public string ReportName { get; set; }
		#endregion

		/// <summary>
		/// What a participant is, as the scrape parsers give it in Status.
		/// </summary>
		public enum eParticipantCategory
		{
			Competitor,
		}

		#region Constructors
		public CompetitorMessage()
		{
		}

		public CompetitorMessage(string aCompetitorID, string aCompetitorNumber, int aTransponderNumber, int aStatus, string aCatID, string aTeamName, string aCarMake)
		{
			myCompetitorID = aCompetitorID;
			myCompetitorNumber = aCompetitorNumber;
			myTransponderNumber = aTransponderNumber;
			myStatus = aStatus;
			myCategoryID = aCatID;
			myTeamName = aTeamName;
			myCarMake = aCarMake;
			CarColour = Color.Empty;
			ReportName = aCompetitorID;
		}

		public CompetitorMessage(string aCompetitorID, string aCompetitorNumber, int aTransponderNumber, int aStatus, string aCatID, string aTeamName, string aCarMake, Color aCarColour, string aReportName)
		{
			myCompetitorID = aCompetitorID;
			myCompetitorNumber = aCompetitorNumber;
			myTransponderNumber = aTransponderNumber;
			myStatus = aStatus;
			myCategoryID = aCatID;
			myTeamName = aTeamName;
			myCarMake = aCarMake;
			CarColour = aCarColour;
			ReportName = aReportName;
		}
		#endregion

		#region Methods

		#region Public
		/// <summary>
		/// Builds a new object from the current values, so the copy gets its own MessageTime from
		/// the base constructor, set to the local time of cloning rather than the original's time.
		/// </summary>
		public CompetitorMessage Clone()
		{
			return (new CompetitorMessage(myCompetitorID, myCompetitorNumber, myTransponderNumber, myStatus, myCategoryID, myTeamName, myCarMake, CarColour, ReportName));
		}
		#endregion

		#endregion

		#region BaseItemImplementation
		public override string SerializeMessage()
		{
			throw new NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams)
		{
			throw new NotImplementedException();
		}
		#endregion
	}

    public class CompetitorMessageComparer : IEqualityComparer<CompetitorMessage>
    {
        public bool Equals(CompetitorMessage x, CompetitorMessage y)
        {
            if (x == null || y == null)
            {
                return false;
            }

            // A null on one side gives false, but two messages whose IDs are both null compare
            // equal, because == on two null strings is true.
            return ((x.CompetitorID == y.CompetitorID));
        }

        /// <summary>
        /// CompetitorID must be non-null, or this throws.
        /// </summary>
        public int GetHashCode(CompetitorMessage obj)
        {
            return (obj.CompetitorID.GetHashCode());
        }
    }
}
