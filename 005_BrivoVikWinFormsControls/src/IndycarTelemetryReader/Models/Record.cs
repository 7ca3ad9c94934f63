/*
 * Base for every record type: the car number, stint and lap.
 */
namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public abstract class Record
	{
		public int Stint { get; set; }

		public int Lap { get; set; }

		public string CarNumber { get; protected set; }
	}
}
