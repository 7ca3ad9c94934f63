/*
 * Declares one value, BandieraScacchi, which is therefore zero and the default.
 */
namespace LiveDataConnection.Model.Enumerations
{
    public enum TipoStatoCronometraggioEnum
    {
        BandieraScacchi,
    }
}
