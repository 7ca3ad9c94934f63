/*
 * An enumeration with no named values; its default, zero, is unnamed.
 */
namespace LiveDataConnection.Models.Enumerations
{
    public enum TipoMezzoEnum
    {
    }
}
