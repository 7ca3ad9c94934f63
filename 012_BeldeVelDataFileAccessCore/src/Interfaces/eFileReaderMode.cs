namespace BeldeVel.DataFileAccess.Core.Interfaces;

public enum eFileReaderMode
{
    /// <summary>
    /// FilePerLap: one stream per lap. FilePerRun: one stream for the run.
    /// </summary>
    FilePerLap = 0,
    FilePerRun = 1,
}
