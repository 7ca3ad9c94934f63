using System.Reflection;
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Pi.Attributes;

namespace BeldeVel.DataFileAccess.Pi
{
    /// <summary>
    /// The unit tables of the Pi reader and writer. PiUnitData is read from the PiUnit attributes of
    /// eUnit in Unit.cs: unit type and value are the codes stored in a channel record, gain and
    /// offset convert the stored value (raw = value * gain + offset) and the unit string is the HH
    /// unit.
    /// </summary>
    internal static class UnitData
    {
        public static List<PiUnitMapping> PiUnitData { get; } = ReadPiUnitData();

        /// <summary>
        /// Pcode unit names that differ from the HH unit names, mapped to the HH name. No such
        /// names are known, so the table is empty.
        /// </summary>
        public static Dictionary<string, string> PiPCodeUnitData { get; } = new Dictionary<string, string>();

        private static List<PiUnitMapping> ReadPiUnitData()
        {
            var list = new List<PiUnitMapping>();
            foreach (var field in typeof(eUnit).GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                var attribute = field.GetCustomAttribute<PiUnitAttribute>();
                if (attribute == null)
                    continue;
                list.Add(new PiUnitMapping((int)attribute.UnitType, (int)field.GetValue(null), attribute.Gain, attribute.Offset,
                    GetDimension(attribute.UnitType), attribute.UnitString));
            }
            return list;
        }

        private static eDimension GetDimension(eUnitType unitType)
        {
            switch (unitType)
            {
                case eUnitType.Length:
                    return eDimension.Distance;
                case eUnitType.Velocity:
                    return eDimension.Velocity;
                case eUnitType.Angle:
                    return eDimension.Angle;
                case eUnitType.AngularVelocity:
                    return eDimension.EngineSpeed;
                case eUnitType.Pressure:
                    return eDimension.Pressure;
                default:
                    return eDimension.NoDimension;
            }
        }
    }
}
