namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// The data type number stored in a Pi channel record (PiFileWriter writes 7 for its doubles).
/// </summary>
public enum eDataFormat
{
    SByte = 0,
    Byte = 1,
    Int16 = 2,
    UInt16 = 3,
    Int32 = 4,
    UInt32 = 5,
    Single = 6,
    Double = 7,
}
