/*
 * The only member, ExternalStationGroup, is zero, so an unset field already holds it.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eMeteoricConditionsMeasurementSource
    {
        ExternalStationGroup,
    }
}
