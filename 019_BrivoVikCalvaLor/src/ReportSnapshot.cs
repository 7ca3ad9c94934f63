namespace BrivoVik.CalvaLor;

/// <summary>
/// Dati per il report principale: tempi di giro e di pit per macchina.
/// Record piatti, niente DataRow/DataTable.
/// </summary>
internal sealed class ReportSnapshot
{
    /// <summary>
    /// Starts null; default! only silences the nullable warning, so assign this before any read.
    /// </summary>
    public List<string> Cars = default!;
    // car → lap → tempo
    public Dictionary<string, Dictionary<int, double[]>> LapValues = default!;
    public int MaxLap;
    // car → gara → tempo di stop
    public Dictionary<string, Dictionary<int, double[]>> PitValues = default!;
    public int MaxPit;
}
