// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) enum WinSCP.EnumerationOptions, which no package registry serves.
namespace WinSCP
{
    [Flags]
    public enum EnumerationOptions
    {
        None = 0x00,
        AllDirectories = 0x01,
        MatchDirectories = 0x02,
        EnumerateDirectories = 0x04,
    }
}
