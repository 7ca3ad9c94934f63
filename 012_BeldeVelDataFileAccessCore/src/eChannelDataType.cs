/*
 * Storage type of channel samples; the names with the type_ prefix are aliases that share the
 * values of the plain names.
 */
namespace BeldeVel.DataFileAccess.Core;

public enum eChannelDataType
{
    SByte = 0,
    Byte = 1,
    Int16 = 2,
    UInt16 = 3,
    Int32 = 4,
    UInt32 = 5,
    Single = 6,
    Double = 7,
    Unkown = 8,
    ContinuousIrregularDataRate = 9,
    type_si8 = SByte,
    type_ui8 = Byte,
    type_si16 = Int16,
    type_ui16 = UInt16,
    type_si32 = Int32,
    type_ui32 = UInt32,
    type_f32 = Single,
    type_f64 = Double,
}
