/*
 * Login payload with user name, password, container URL and two IP address strings; DataType marks
 * PassWord as password metadata only.
 */
using System.ComponentModel.DataAnnotations;

namespace LiveDataConnection.Models.ApiRequests
{
    public class LoginRequest
    {
        public string UserName { get; set; }
        [DataType(DataType.Password)]
        public string PassWord { get; set; }
        
        public string UrlContainer { get; set; }
        public string ExternalIpAdress { get; set; }
        public string LocalIpAdress { get; set; }
    }
}
