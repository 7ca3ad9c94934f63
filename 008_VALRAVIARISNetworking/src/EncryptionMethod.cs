/*
 * Chooses the transport for Connect: Ssl turns SSL on, and None leaves it off.
 */
namespace VALRAVIA.RIS.Networking
{
    public enum EncryptionMethod
    {
        None,
        Ssl
    }
}
