
/*
 * Attribute that records a unit type and unit text, plus a gain and an offset, for whatever it is
 * placed on; the three constructors differ only in how many of the four values they set, and the
 * rest keep their field defaults.
 */
namespace BeldeVel.DataFileAccess.Pi.Attributes
{
    internal class PiUnitAttribute : System.Attribute
    {
        private eUnitType _unitType;

        private string _unitString;

        /// <summary>
        /// Starts at 1.0 so the two shorter constructors leave a gain of one, while the offset
        /// below starts at zero.
        /// </summary>
        private double _gain = 1.0;

        private double _offset;

        public eUnitType UnitType
        {
            get
            {
                return _unitType;
            }
            set
            {
                _unitType = value;
            }
        }

        public string UnitString
        {
            get
            {
                return _unitString;
            }
            set
            {
                _unitString = value;
            }
        }

        public double Gain
        {
            get
            {
                return _gain;
            }
            set
            {
                _gain = value;
            }
        }

        public double Offset
        {
            get
            {
                return _offset;
            }
            set
            {
                _offset = value;
            }
        }

        /// <summary>
        /// Only type and text are set here; Gain stays 1.0 and Offset stays 0.
        /// </summary>
        public PiUnitAttribute(eUnitType aUnit, string aUnitString)
        {
            UnitType = aUnit;
            UnitString = aUnitString;
        }

        public PiUnitAttribute(eUnitType aUnit, string aUnitString, double aGain)
        {
            UnitType = aUnit;
            UnitString = aUnitString;
            Gain = aGain;
        }

        public PiUnitAttribute(eUnitType aUnit, string aUnitString, double aGain, double anOffset)
        {
            UnitType = aUnit;
            UnitString = aUnitString;
            Gain = aGain;
            Offset = anOffset;
        }
    }
}
