// Stand-in for WinSCP .NET assembly (WinSCPnet.dll) class WinSCP.TransferOptions, which no package registry serves.
// The project passes none (Nothing); the type is here for Session.GetFileToDirectory's signature.
namespace WinSCP
{
    public class TransferOptions
    {
    }
}
