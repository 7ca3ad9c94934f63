namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// The file parameter that HHPdsFileCreator.UpdateFileParameter changes.
/// </summary>
public enum ePiFileParameterUpdate
{
    FileName,
    Session,
    Outing,
    FirstLap,
    Track,
    Driver,
    Car,
    DriverComment,
    ShortComment,
    LongComment,
}
