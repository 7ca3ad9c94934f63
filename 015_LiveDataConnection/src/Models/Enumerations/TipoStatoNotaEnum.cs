/*
 * Six values numbered from zero, so BandieraVerde is the default; TipoStatoPistaEnum lists the
 * same names in the same order.
 */
namespace LiveDataConnection.Model.Enumerations
{
    public enum TipoStatoNotaEnum
    {
        BandieraVerde,
        BandieraGialla_FullCourseYellow,
        BandieraGialla_SafetyCar,
        BandieraGialla_VirtualSafetyCar,
        BandieraRossa_AcquisizioneChiusa,
        BandieraRossa_AcquisizioneAperta,
    }
}
