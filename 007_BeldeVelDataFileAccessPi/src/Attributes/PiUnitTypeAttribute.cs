/*
 * Attribute carrying one string, set by its constructor and exposed through a settable property,
 * for whatever it marks.
 */
using System;

namespace BeldeVel.DataFileAccess.Pi.Attributes
{
    internal class PiUnitTypeAttribute : Attribute
    {
        private string _motecUnitTypeString;

        public string MotecUnitTypeString
        {
            get
            {
                return _motecUnitTypeString;
            }
            set
            {
                _motecUnitTypeString = value;
            }
        }

        public PiUnitTypeAttribute(string aMotecUnitTypeString)
        {
            MotecUnitTypeString = aMotecUnitTypeString;
        }
    }
}
