// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) class WinSCP.SessionOptions, which no package registry serves.
// Only the members the project calls (HHWinSCPFtpClient, SwissTimingMessageParser, FtpInterface through IHHFtpWebDAVClient).
namespace WinSCP
{
    public class SessionOptions
    {
        public Protocol Protocol { get; set; }
        public string HostName { get; set; }
        public int PortNumber { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public int TimeoutInMilliseconds { get; set; } = 15000;
        public FtpMode FtpMode { get; set; }
        public FtpSecure FtpSecure { get; set; }
        public SshHostKeyPolicy SshHostKeyPolicy { get; set; }
    }
}
