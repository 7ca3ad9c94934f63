/*
 * Holds the client name and description that the login command sends, both empty until set.
 */
namespace VALRAVIA.RIS.Networking
{
    public class ClientInformation
    {
        public ClientInformation()
        {
            Name = string.Empty;
            Description = string.Empty;
        }

        public string Name { get; set; }
        public string Description { get; set; }
    }
}
