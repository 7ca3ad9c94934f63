/*
 * A driver reported for a car, identified only by its DriverId string.
 */
namespace BrivoVik.WinFormsControls.Filtering
{
    public class FilterObjectDriver
    {
        public FilterObjectDriver(string driverId)
        {
            DriverId = driverId;
        }

        public string DriverId { get; set; }
    }
}
