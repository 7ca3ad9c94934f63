/*
 * One car seen in the live session, keyed by CarId, with the drivers reported for it.
 */
namespace BrivoVik.WinFormsControls.Filtering
{
    public class FilterObjectCar
    {
        public List<FilterObjectDriver> Drivers { get; set; } = new List<FilterObjectDriver>();

        public FilterObjectCar(string carId)
        {
            CarId = carId;
        }

        public string CarId { get; set; }
    }
}
