// Stand-in for the System.Net.FtpClient library's class System.Net.FtpClient.FtpListItem, which no package registry serves.
namespace System.Net.FtpClient
{
    public class FtpListItem
    {
        public string Name { get; set; }
        public string FullName { get; set; }
        public DateTime Modified { get; set; }
    }
}
