/*
 * Each member's attribute records the value type it expects: bool for IsSeconds and IsSpeed,
 * double for LengthForSpeedCalculation.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public enum eUpdateTimeDataTypeMode
{
    [TimeDataTypeUpdateValueDataType(typeof(bool))]
    IsSeconds,
    [TimeDataTypeUpdateValueDataType(typeof(bool))]
    IsSpeed,
    [TimeDataTypeUpdateValueDataType(typeof(double))]
    LengthForSpeedCalculation
}
