using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    /// <summary>
    /// Points for one car, tagged "CHO". Before and ThisRace values are filled only by the
    /// seven-argument constructor or by assignment.
    /// </summary>
    [TimingMessage("CHO")]
    public class ChampionshipPointsMessage : BaseTimingMessage
    {
        #region Properties
        // The ID of the car that this points information is associated with
        [JsonPropertyName("cid")]
        public string CarId { get; set; }

        [JsonPropertyName("tp")]
        public int TeamPoints { get; set; }

        [JsonPropertyName("dp")]
        public int DriverPoints { get; set; }

        // Both of these Point properties are used to store the points from before the current race.
        // The goal is to make it easier for third parties to tell the points from before the current
        // race and after the race that is currently running.
        [JsonPropertyName("tpb")]
        public int TeamPointsBefore { get; set; }

        [JsonPropertyName("dpb")]
        public int DriverPointsBefore { get; set; }

        [JsonPropertyName("tptr")]
        public int TeamPointsThisRace { get; set; }

        [JsonPropertyName("dptr")]
        public int DriverPointsThisRace { get; set; }
        #endregion

        #region Constructors
        public ChampionshipPointsMessage()
        {
        }

        public ChampionshipPointsMessage(string carId, int teamPoints, int driverPoints,
            int teamPointsBefore, int driverPointsBefore, int teamPointsThisRace, int driverPointsThisRace)
        {
            CarId = carId;
            TeamPoints = teamPoints;
            DriverPoints = driverPoints;
            TeamPointsBefore = teamPointsBefore;
            DriverPointsBefore = driverPointsBefore;
            TeamPointsThisRace = teamPointsThisRace;
            DriverPointsThisRace = driverPointsThisRace;
        }

        /// <summary>
        /// Fills all four Before and ThisRace fields with Int32.MaxValue rather than 0; adding
        /// anything to one of these values overflows int.
        /// </summary>
        public ChampionshipPointsMessage(string carId, int teamPoints, int driverPoints)
            : this(carId, teamPoints, driverPoints, Int32.MaxValue, Int32.MaxValue, Int32.MaxValue, Int32.MaxValue)
        {
        }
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
}
