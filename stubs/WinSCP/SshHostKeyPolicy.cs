// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) enum WinSCP.SshHostKeyPolicy, which no package registry serves.
namespace WinSCP
{
    public enum SshHostKeyPolicy
    {
        Check, GiveUpSecurityAndAcceptAny, AcceptNew
    }
}
