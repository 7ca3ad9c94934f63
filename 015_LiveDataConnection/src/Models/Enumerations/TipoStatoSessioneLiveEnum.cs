namespace LiveDataConnection.Models.Enumerations
{
    public enum TipoStatoSessioneLiveEnum
    {
        OFFLINE,
        Live,
        BandieraGialla_FullCourseYellow,
        BandieraGialla_SafetyCar,
        BandieraGialla_VirtualSafetyCar,
        BandieraScacchi,
        RedFlag,
        SessionSuspended,
        GREEN_FLAG,
        // The flags as the timing sets them (Italian), under the names the live-state reader knows.
        BandieraVerde = GREEN_FLAG,
        BandieraRossa = RedFlag,
    }
}
