namespace BrivoVik.DAL.Models
{
    /// <summary>
    /// This car profile model is used to add a new car profile
    /// </summary>
    public class CarProfileModel
    {
        public int ID { get; set; }
        public string Title { get; set; }
        public string Comments { get; set; }
        /// <summary>
        /// SessionID is a string here, while CarProfileTableWeb keys profiles by an int ID.
        /// </summary>
        public string SessionID { get; set; }
        public string ProfileType { get; set; }
        public bool isDefault { get; set; }
    }
}
