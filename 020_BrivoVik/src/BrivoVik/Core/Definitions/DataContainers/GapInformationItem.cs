/*
 * Records one car's gap value, the session time at which it was updated, and a safety-car flag.
 */
namespace BrivoVik.Core.Definitions.DataContainers
{
    public class GapInformationItem
    {
        public string CarID { get; set; }

        public double Gap { get; set; }

        public double SessionTimeOfUpdate { get; set; }

        public bool IsSafetyCar { get; set; }

        public GapInformationItem()
        {
        }

        /// <summary>
        /// Leaves IsSafetyCar false; use the four-argument constructor to set it.
        /// </summary>
        public GapInformationItem(string aCarID, double aGap, double aSessionTimeOfUpdate)
        {
            CarID = aCarID;
            Gap = aGap;
            SessionTimeOfUpdate = aSessionTimeOfUpdate;
            IsSafetyCar = false;
        }
        
        public GapInformationItem(string aCarID, double aGap, double aSessionTimeOfUpdate, bool anIsSafetyCar)
        {
            this.CarID = aCarID;
            this.Gap = aGap;
            this.SessionTimeOfUpdate = aSessionTimeOfUpdate;
            this.IsSafetyCar = anIsSafetyCar;
        }

        /// <summary>
        /// Copies all four values into a new item, so later property changes on either object do
        /// not affect the other.
        /// </summary>
        public GapInformationItem Clone()
        {
            return new GapInformationItem(CarID, Gap, SessionTimeOfUpdate, IsSafetyCar);
        }
    }
}
