/*
 * A gap track-map car for the safety car that adds a Deployed flag and passes every constructor
 * argument on to GapTrackMapCar.
 */
using System.Drawing;

namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
{
    public class GapTrackMapSafetyCar : GapTrackMapCar
    {
        public bool Deployed { get; set; }
        public GapTrackMapSafetyCar(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID, int aNumberOfLapsAheadToShow) : base(aCarID, aCarColour, aCategoryID, aTyreManufacturerID, aNumberOfLapsAheadToShow)
        {
        }
    }
}
