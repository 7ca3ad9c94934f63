/*
 * Copy of another file's metadata for a lap subset. Driver, venue, comments, car, outing time,
 * session number, outing number and laps offset are copied at construction. StartLapNumber becomes
 * the requested starting lap only when that lap is later than the original's. EventName,
 * SessionName and RunNumber are not copied and keep their default values.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class SubSetFileProperties : IFileProperties
{
    public string DriverName {get;}
    public string VenueName {get; }
    public string LongComment {get; }
    public string ShortComment {get; }
    public string CarId {get; }
    public DateTime OutingTime {get; }

    public SubSetFileProperties(IFileProperties fileProperties, int? startingLap)
    {
	DriverName = fileProperties.DriverName;
	VenueName = fileProperties.VenueName;
	LongComment = fileProperties.LongComment;
	ShortComment = fileProperties.ShortComment;
	CarId = fileProperties.CarId;
	OutingTime = fileProperties.OutingTime;
	SessionNumber = fileProperties.SessionNumber;
	OutingNumber = fileProperties.OutingNumber;
	LapsOffset = fileProperties.LapsOffset;
	// Example: an original start of 3 with startingLap 5 gives 5; startingLap 2, or no starting
	// lap, keeps 3.
	if (startingLap.HasValue && startingLap.Value > fileProperties.StartLapNumber)
	{
	    StartLapNumber = startingLap.Value;
	}
	else
	{
	    StartLapNumber = fileProperties.StartLapNumber;
	}
    }


    public int StartLapNumber { get; set; }
    public int SessionNumber { get; set; }
    public int OutingNumber { get; set; }
    public ulong LapsOffset { get; set; }
    public string EventName {get;set;}
    public string SessionName {get;set;}
    public int RunNumber {get;set;}
}
