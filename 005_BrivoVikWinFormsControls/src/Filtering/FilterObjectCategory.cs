/*
 * One category seen in the session with its cars; FilterObject moves a car here by removing it
 * elsewhere.
 */
namespace BrivoVik.WinFormsControls.Filtering
{
    public class FilterObjectCategory
    {
        public FilterObjectCategory(string aCategoryID)
        {
            this.CategoryID = aCategoryID;
        }

        public string CategoryID { get; set; }
        public List<FilterObjectCar> Cars { get; set; } = new List<FilterObjectCar>();
    }
}
