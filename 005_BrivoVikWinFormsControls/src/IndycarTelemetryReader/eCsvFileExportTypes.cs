/*
 * CSV export layouts, from a single file to per car per lap, plus NoneSelected.
 */
namespace BrivoVik.WinFormsControls.IndycarTelemetryReader;

public enum eCsvFileExportTypes
{
    SingleFile,
    OneFilePerCar,
    OneFilePerStint,
    OneFilePerCarPerLap,
    NoneSelected
}
