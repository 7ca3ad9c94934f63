/*
 * Mutable session metadata for one file: event, session, driver, venue, car, comments, outing
 * time, and the lap, session and outing numbers. Every property here is settable, while most are
 * read-only on the interface.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class FileProperties : IFileProperties
{
    public string EventName { get; set; }
    public string SessionName { get; set; }
    public int RunNumber { get; set; }
    public string DriverName { get; set; }
    public string VenueName { get; set; }
    public string LongComment { get; set; }
    public string ShortComment { get; set; }
    public string CarId { get; set; }
    public DateTime OutingTime { get; set; }
    public int StartLapNumber { get; set; }
    public int SessionNumber { get; set; }
    public int OutingNumber { get; set; }
    public ulong LapsOffset { get; set; }
}
