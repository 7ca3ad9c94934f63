namespace BeldeVel.DataFileAccess.Core;

public enum eChannelDataType
{
    /// <summary>
    /// Values are explicit so the numbering stays fixed if members are reordered.
    /// </summary>
    SByte = 0,
    Byte = 1,
    Int16 = 2,
    UInt16 = 3,
    Int32 = 4,
    UInt32 = 5,
    Single = 6,
    Double = 7,
    Unkown = 8,
}
