/*
 * Converts channel values to and from an encoded form; NumberOfDecimals gives the precision.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IEncodableChannel
{
    int NumberOfDecimals { get; }

    double? EncodeValue(double? value);

    double? DecodeValue(double? value);
}
