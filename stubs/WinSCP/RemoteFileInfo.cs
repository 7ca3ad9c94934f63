// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) class WinSCP.RemoteFileInfo, which no package registry serves.
namespace WinSCP
{
    public class RemoteFileInfo
    {
        public string Name { get; set; }
        public string FullName { get; set; }
        public bool IsDirectory { get; set; }
        public bool IsThisDirectory => IsDirectory && Name == ".";
        public bool IsParentDirectory => IsDirectory && Name == "..";
        public DateTime LastWriteTime { get; set; }
    }
}
