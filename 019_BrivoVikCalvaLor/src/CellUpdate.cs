namespace BrivoVik.CalvaLor;

/// <summary>Cella del report da scrivere.</summary>
internal sealed class CellUpdate
{
    public bool Pit;
    public int Row;
    public int Col;
    public double Value;
    /// <summary>
    /// Nullable, so a cell may carry no format string at all.
    /// </summary>
    public string? Format;
}
