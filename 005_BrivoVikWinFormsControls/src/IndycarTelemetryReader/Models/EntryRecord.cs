/*
 * Links a car number to a driver name.
 */
namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public class EntryRecord : Record
	{
		public string DriverName { get; private set; }

		public EntryRecord(string carNumber, string driverName)
		{
			CarNumber = carNumber;
			DriverName = driverName;
		}
	}
}
