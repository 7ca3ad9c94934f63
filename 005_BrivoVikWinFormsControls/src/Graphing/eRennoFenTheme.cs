namespace BrivoVik.WinFormsControls.Graphing;

/// <summary>
/// Just writes out the values for <see cref="OxyPlot.WindowsForms.ThemeStyle"/> so that we don't
/// need to reference the library everywhere
/// </summary>
public enum eRennoFenTheme
{
    /// <summary>
    /// White is first and the default; keep members aligned with ThemeStyle.
    /// </summary>
    White,
    Black
}
