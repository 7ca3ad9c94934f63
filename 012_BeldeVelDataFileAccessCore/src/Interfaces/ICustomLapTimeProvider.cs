/*
 * Supplies a list of lap times; each implementation decides their source.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface ICustomLapTimeProvider
{
    List<double> GetLapTimes();
}
