// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) enum WinSCP.Protocol, which no package registry serves.
namespace WinSCP
{
    public enum Protocol
    {
        Sftp, Scp, Ftp, Webdav, S3
    }
}
