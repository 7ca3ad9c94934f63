/*
 * Describes one tyre of a stint (ID, type, new flag, lifetime age and a start-of-session usage
 * flag). It also groups four tyres into a set ordered FLTyre, FRTyre, RLTyre, RRTyre. Both classes
 * have Clone methods that copy field by field, and the set clones each of its tyres.
 */
namespace BrivoVik.Core.Definitions.DataContainers
{
    public class StintTyre
    {
        public string TyreID { get; set; }
        public string TyreType { get; set; }
        public bool IsNew { get; set; }
        public int AgeLifetime { get; set; }
        public bool UsedAtBeginningOfSession { get; set; }

        /// <summary>
        /// Every constructor leaves UsedAtBeginningOfSession false; only Clone or setting the
        /// property changes it.
        /// </summary>
        public StintTyre()
        {
            TyreID = "";
            TyreType = "";
            IsNew = true;
            AgeLifetime = 0;
        }

        public StintTyre(string aTyreID, string aTyreType, bool anIsNew)
        {
            TyreID = aTyreID;
            TyreType = aTyreType;
            IsNew = anIsNew;
            AgeLifetime = 0;
        }

        public StintTyre(string aTyreID, string aTyreType, bool anIsNew, int anAgeLifetime)
        {
            TyreID = aTyreID;
            TyreType = aTyreType;
            IsNew = anIsNew;
            AgeLifetime =anAgeLifetime;
        }

        public StintTyre Clone()
        {
            return new StintTyre { TyreID = TyreID, TyreType = TyreType, IsNew = IsNew, AgeLifetime = AgeLifetime, UsedAtBeginningOfSession = UsedAtBeginningOfSession };
        }
    }

    public class StintTyreSet
    {
        /// <summary>
        /// Both constructors create four slots, indexed 0 to 3 in the order of the four tyre
        /// properties.
        /// </summary>
        private StintTyre[] _tyres;
        
        public StintTyre FLTyre{ get => _tyres[0]; set => _tyres[0] = value; }
        public StintTyre FRTyre{ get => _tyres[1]; set => _tyres[1] = value; }
        public StintTyre RLTyre{ get => _tyres[2]; set => _tyres[2] = value; }
        public StintTyre RRTyre{ get => _tyres[3]; set => _tyres[3] = value; }

        public StintTyreSet()
        {
            _tyres = new StintTyre[4] { new StintTyre(), new StintTyre(), new StintTyre(), new StintTyre() };
        }

        public StintTyreSet(StintTyre aFLTyre, StintTyre aFRTyre, StintTyre aRLTyre, StintTyre aRRTyre)
        {
            // Keeps the given tyre objects themselves, not copies of them.
            _tyres = new StintTyre[] { aFLTyre, aFRTyre, aRLTyre, aRRTyre };
        }

        public StintTyre[] AllTyres()
        {
            // Returns the internal array, so replacing an element here also replaces the matching
            // tyre property.
            return _tyres;
        }

        public StintTyreSet Clone()
        {
            return new StintTyreSet(FLTyre.Clone(), FRTyre.Clone(), RLTyre.Clone(), RRTyre.Clone());
        }
    }
}
