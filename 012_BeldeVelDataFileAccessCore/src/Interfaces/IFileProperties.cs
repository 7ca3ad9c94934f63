/*
 * Session metadata for a data file. Lap, session and outing numbers and the laps offset are
 * writable through the interface; the other fields are read-only.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IFileProperties
{
    string EventName { get; }
    string SessionName { get; }
    int RunNumber { get; }
    string DriverName { get; }
    string VenueName { get; }
    string LongComment { get; }
    string ShortComment { get; }
    string CarId { get; }
    DateTime OutingTime { get; }
    int StartLapNumber { get; set; }
    int SessionNumber { get; set; }
    int OutingNumber { get; set; }
    ulong LapsOffset { get; set; }
}
