using BeldeVel.Core.Units;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BeldeVel.DataFileAccess.Pi {
    /// <summary>
    /// Provides mapping between PI units and HH units.
    /// </summary>
    static class PiUnitMapper {
        /// <summary>
        /// Both tables are taken once, at type initialization. Lookups scan unitMappings in list
        /// order, so the first of any duplicate entries wins.
        /// </summary>
        private static List<PiUnitMapping> unitMappings = UnitData.PiUnitData;
        private static Dictionary<string, string> pCodeUnitNames = UnitData.PiPCodeUnitData;

        public static int UnitTypeForUnitless {
            get => 0;
        }

        public static int UnitValueForUnitless {
            get => 0;
        }

        /// <summary>
        /// Gets the unit mapping for a given PI unit type and unit value.
        /// </summary>
        /// <param name="unitType"></param>
        /// <param name="unitValue"></param>
        /// <returns></returns>
        public static PiUnitMapping GetUnitMapping(int unitType, int unitValue) {
            // Type and value must both match. List order decides between duplicates.
            PiUnitMapping cResult = unitMappings.FirstOrDefault(cMapping => cMapping.UnitType == unitType &&
                                                                            cMapping.UnitValue == unitValue);

            if (cResult != null) {
                return cResult;
            }

            // Fallback for an unknown code: unit type 3, value 0, gain 1.0, offset 0.0, dimension
            // 0 and an empty unit name. Each call makes a new instance, so compare fields, not
            // references.
            return new PiUnitMapping(3, 0, 1.0, 0.0, 0, string.Empty);
        }

        /// <summary>
        /// Gets the PiUnitMapping for a given PI unit name, check the unit conversations file for a full list of names.
        /// If unit is not found return a PiUnitMapping which will be a unitless unit.
        /// </summary>
        /// <param name="unitName"></param>
        /// <returns></returns>
        public static PiUnitMapping GetUnitMappingByName(string unitName) {
            // Case-insensitive ordinal match on HHUnit, so "Bar" and "bar" find the same entry. A
            // null unitName matches nothing and returns the fallback.
            PiUnitMapping cResult = unitMappings.FirstOrDefault(cMapping => cMapping.HHUnit.Equals(unitName, StringComparison.OrdinalIgnoreCase));
            if (cResult != null) {
                return cResult;
            }

            return new PiUnitMapping(3, 0, 1.0, 0.0, 0, string.Empty);
        }

        /// <summary>
        /// Gets the PiUnitMapping for a given pcode unit name, check the unit conversations file for a full list of names.
        /// If unit is not found return a PiUnitMapping which will be a unitless unit.
        /// </summary>
        /// <param name="unitName"></param>
        /// <returns></returns>
        public static PiUnitMapping GetPCodeUnitMappingByName(string unitName) {
            // Some pcode conversions go weird, we'll just undo the conversion as best as possible
            if (PiUnitMapper.pCodeUnitNames.ContainsKey(unitName)) {
                // Only one substitution is applied; the replacement is not looked up in
                // pCodeUnitNames again. A null unitName throws before this point, because
                // Dictionary.ContainsKey rejects null keys.
                unitName = PiUnitMapper.pCodeUnitNames[unitName];
            }

            // From here the lookup and fallback are the same as GetUnitMappingByName.
            PiUnitMapping cResult = unitMappings.FirstOrDefault(cMapping => cMapping.HHUnit.Equals(unitName, StringComparison.OrdinalIgnoreCase));
            if (cResult != null) {
                return cResult;
            }

            return new PiUnitMapping(3, 0, 1.0, 0.0, 0, string.Empty);
        }
    }

    /// <summary>
    /// Represents info about the mapping between a PI defined unit and a HH defined unit.
    /// </summary>
    class PiUnitMapping {
        private readonly int unitType;
        private readonly int unitValue;
        private readonly double gain;
        private readonly double offset;
        private readonly eDimension hhDimension;
        private readonly string hhUnit;

        /// <summary>
        /// Creates a new PiUnitMapping instance
        /// </summary>
        /// <param name="unitType"></param>
        /// <param name="unitValue"></param>
        /// <param name="gain"></param>
        /// <param name="offset"></param>
        /// <param name="hHDimension"></param>
        /// <param name="hHUnit"></param>
        public PiUnitMapping(int unitType, int unitValue, double gain, double offset, eDimension hHDimension, string hHUnit) {
            // Nothing is checked: gain, offset and unit name are stored exactly as passed.
            this.unitType = unitType;
            this.unitValue = unitValue;
            this.gain = gain;
            this.offset = offset;
            hhDimension = hHDimension;
            hhUnit = hHUnit;
        }

        /// <summary>
        /// Gets the PI unit type
        /// </summary>
        public int UnitType {
            get => unitType;
        }

        /// <summary>
        /// Gets the PI unit value
        /// </summary>
        public int UnitValue {
            get => unitValue;
        }

        /// <summary>
        /// The gain to apply to profile data to convert the PI unit to the HH unit.
        /// </summary>
        public double Gain {
            get => gain;
        }

        /// <summary>
        /// The offset to apply to profile data to convert the PI unit to the HH unit.
        /// </summary>
        public double Offset {
            get => offset;
        }

        /// <summary>
        /// The HH dimension.
        /// </summary>
        public eDimension HHDimension {
            get => hhDimension;
        }

        /// <summary>
        /// The HH unit.
        /// </summary>
        public string HHUnit {
            get => hhUnit;
        }
    }
}
