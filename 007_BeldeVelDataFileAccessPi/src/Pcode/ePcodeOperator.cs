/*
 * Declares fourteen pcode operators, valued 0 to 13 in declaration order, so inserting one
 * renumbers every operator after it.
 */
namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal enum ePcodeOperator
    {
        Multiplication,
        Addition,
        Subtraction,
        Division,
        Power,
        LogicalOr,
        LogicalAnd,
        Compare,
        GreaterThan,
        GreaterEqual,
        LowerThan,
        LowerEqual,
        ArimeticShiftLeft,
        ArimeticShiftRight,
    }
}
