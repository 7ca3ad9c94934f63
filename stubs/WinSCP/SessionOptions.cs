// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) class WinSCP.SessionOptions, which no package registry serves.
// Only what the project names is here: the type itself, held by IHHFtpWebDAVClient.
namespace WinSCP
{
    public class SessionOptions
    {
    }
}
