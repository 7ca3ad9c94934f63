namespace LiveDataConnection.Models.Enumerations
{
    public enum TipoStatoSessioneLiveEnum
    {
        OFFLINE,
        Live,
        BandieraVerde,
        BandieraGialla_FullCourseYellow,
        BandieraGialla_SafetyCar,
        BandieraGialla_VirtualSafetyCar,
        BandieraRossa,
        BandieraScacchi,
        RedFlag,
        SessionSuspended,
        GREEN_FLAG,
    }
}
