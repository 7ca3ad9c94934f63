/*
 * One stored lap from a query: its ID, number and lap time.
 */
namespace BrivoVik.WinFormsControls.GpsData
{
    public class GpsQueryLapItem
    {
        public string LapID { get; set; }

        public int LapNumber { get; set; }

        public double LapTime { get; set; }
    }
}
