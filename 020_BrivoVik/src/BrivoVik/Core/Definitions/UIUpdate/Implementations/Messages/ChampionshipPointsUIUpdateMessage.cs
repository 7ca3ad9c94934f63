/*
 * Carries a car's team and driver championship points as totals, values before, and this race's
 * share, as a UI update message.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class ChampionshipPointsUIUpdateMessage : BaseUIUpdateMessage
    {
        public int TeamPoints { get; set; }
        public int DriverPoints { get; set; }

        public int TeamPointsBefore { get; set; }
        public int DriverPointsBefore { get; set; }

        public int TeamPointsThisRace { get; set; }
        public int DriverPointsThisRace { get; set; }

        public ChampionshipPointsUIUpdateMessage() : base("")
        {

        }
        /// <summary>
        /// Uses the one-argument base constructor with the car ID; nothing here adds the values up,
        /// so a caller passing a before value of 10 and a this-race value of 8 must pass 18 itself
        /// if the total should be their sum.
        /// </summary>
        public ChampionshipPointsUIUpdateMessage(string carId, int teamPoints, int driverPoints, int teamPointsBefore, int driverPointsBefore, int teamPointsThisRace, int driverPointsThisRace) : base(carId)
        {
            TeamPoints = teamPoints;
            DriverPoints = driverPoints;

            TeamPointsBefore = teamPointsBefore;
            DriverPointsBefore = driverPointsBefore;

            TeamPointsThisRace = teamPointsThisRace;
            DriverPointsThisRace = driverPointsThisRace;

        }

        /// <summary>
        /// Passes ItemID back as the car ID.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new ChampionshipPointsUIUpdateMessage(ItemID, TeamPoints, DriverPoints, TeamPointsBefore, DriverPointsBefore, TeamPointsThisRace, DriverPointsThisRace);
        }
    }
}
