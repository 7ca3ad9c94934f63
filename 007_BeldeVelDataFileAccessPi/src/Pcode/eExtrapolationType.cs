/*
 * Declares three extrapolation choices, valued 0, 1 and 2 in order.
 */
namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal enum eExtrapolationType
    {
        Extrapolate,
        Interpolate,
        Hold
    }
}
