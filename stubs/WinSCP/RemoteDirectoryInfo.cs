// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) class WinSCP.RemoteDirectoryInfo, which no package registry serves.
namespace WinSCP
{
    public class RemoteDirectoryInfo
    {
        public List<RemoteFileInfo> Files { get; } = new List<RemoteFileInfo>();
    }
}
