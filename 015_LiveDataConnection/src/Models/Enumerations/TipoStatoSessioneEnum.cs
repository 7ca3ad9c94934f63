/*
 * Two values: InCorso is zero and the default, Terminata is one.
 */
namespace LiveDataConnection.Models.Enumerations
{
    public enum TipoStatoSessioneEnum
    {
        InCorso,
        Terminata,
    }
}
