namespace BrivoVik.WinFormsControls.IndycarTelemetryReader;

/// <summary>
/// Member names are the one-letter status codes, and the summaries give their meanings.
/// </summary>
public enum eMultiLoopTrackStatus
{
    /// <summary>
    /// Green
    /// </summary>
    G,
    /// <summary>
    /// Yellow
    /// </summary>
    Y,
    /// <summary>
    /// Red
    /// </summary>
    R,
    /// <summary>
    /// White
    /// </summary>
    W,
    /// <summary>
    /// Checkered
    /// </summary>
    K,
    /// <summary>
    /// Pack Pace (yellow/green)
    /// </summary>
    U,
    /// <summary>
    /// Caution Pace (yellow/white)
    /// </summary>
    C
}
