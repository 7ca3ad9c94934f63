namespace BrivoVik.CalvaLor;

/// <summary>
/// Segnale interno: un foglio previsto manca nel workbook (template generato da una versione
/// diversa del programma).
/// </summary>
internal sealed class SheetMissingException(string sheet)
    : Exception($"Foglio '{sheet}' non trovato: serve riscrivere la struttura.");
