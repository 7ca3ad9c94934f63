/*
 * Holds a driver's ID, display name and categorisation; the constructor starts the report name as
 * the ID, and callers may later replace it.
 */
namespace BrivoVik.WinFormsControls.LiveCrossingOrder
{
    public class LiveCrossingOrderDriver
    {
        public string DriverID { get; set; }

        public string DriverReportName { get; set; }

        public string DriverCategorisation { get; set; } = "";

        public LiveCrossingOrderDriver(string aDriverID, string aDriverCategorisation)
        {
            DriverID = aDriverID;
            DriverReportName = aDriverID;

            DriverCategorisation = aDriverCategorisation;
        }
    }
}
