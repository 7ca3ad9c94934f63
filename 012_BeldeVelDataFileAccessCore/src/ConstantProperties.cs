/*
 * Settable name and numeric value implementing the read-only constant interface.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class ConstantProperties : IConstantProperties
{
    public string Name { get; set; }
    public double Value { get; set; }
}
