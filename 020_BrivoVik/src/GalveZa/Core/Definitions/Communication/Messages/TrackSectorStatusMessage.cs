/*
 * Timing message tagged "SS" that gives the track status of one named zone at a session time.
 */
using System;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("SS")]
	public class TrackSectorStatusMessage : BaseTimingMessage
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

		[System.Text.Json.Serialization.JsonPropertyName("zn")]
        public string ZoneName { get; set; }

		/// <summary>
		/// This eTrackStatus can be grouped as green, yellow or red with TrackStatusHelpers, where
		/// LocalYellow counts as green.
		/// </summary>
		[System.Text.Json.Serialization.JsonPropertyName("zs")]
        public eTrackStatus ZoneStatus { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("st")]
        public double SessionTime { get; set; }

		#endregion

		#region CONSTRUCTOR

		public TrackSectorStatusMessage()
			: base()
		{
		}

		/// <summary>
		/// Stores the three values as given. The parameterless constructor leaves ZoneName null,
		/// ZoneStatus at the enum's zero value and SessionTime at 0.
		/// </summary>
		public TrackSectorStatusMessage(string aZoneName, eTrackStatus aZoneStatus, double aSessionTime)
			: base()
		{
			ZoneName = aZoneName;
			ZoneStatus = aZoneStatus;
			SessionTime = aSessionTime;
		}
		#endregion CONSTRUCTOR
    }
}
