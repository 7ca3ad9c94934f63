/*
 * Telemetry source choices; Display names LoA, X2 and Auto label L, X and Auto.
 */
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

public enum eTelemetrySource
{
    [Display(Name = "LoA")]
    L,
    [Display(Name = "X2")]
    X,
    [Display(Name = "Auto")]
    Auto
}
