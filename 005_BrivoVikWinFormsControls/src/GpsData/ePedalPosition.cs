namespace BrivoVik.WinFormsControls.GpsData;

/// <summary>
/// Pedal states: throttle, coast or brake.
/// </summary>
public enum ePedalPosition
{
    Throttle,
    Coast,
    Brake
}
