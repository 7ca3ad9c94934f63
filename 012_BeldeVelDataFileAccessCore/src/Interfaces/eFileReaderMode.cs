namespace BeldeVel.DataFileAccess.Core.Interfaces;

public enum eFileReaderMode
{
    /// <summary>
    /// FilePerLap: one stream per lap. FilePerRun: one stream for the run. SingleFile: one file that
    /// holds all laps (Pi .pds).
    /// </summary>
    FilePerLap = 0,
    FilePerRun = 1,
    SingleFile = 2,
}
