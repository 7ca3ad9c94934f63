/*
 * A named numeric constant that belongs to a data file.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IConstantProperties
{
    string Name { get; }
    double Value { get; }
}
