/*
 * Declares two data-structure kinds: Vector is 0 and Scalar is 1.
 */
namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal enum ePIFunctionDataStructure
    {
        Vector,
        Scalar
    }
}
