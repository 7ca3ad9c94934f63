// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) enum WinSCP.FtpMode, which no package registry serves.
namespace WinSCP
{
    public enum FtpMode
    {
        Passive, Active
    }
}
