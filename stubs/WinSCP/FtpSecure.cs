// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) enum WinSCP.FtpSecure, which no package registry serves.
namespace WinSCP
{
    public enum FtpSecure
    {
        None = 0, Implicit = 1, Explicit = 3
    }
}
