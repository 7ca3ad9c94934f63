using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace BrivoVik.CalvaLor;

/// <summary>
/// Scrive il report in Excel. Se il workbook è aperto in Excel lo si scrive IN LIVE
/// (COM verso l'istanza già in esecuzione), così l'app resta aperta e l'aggiornamento
/// è immediato. Se il file non è in uso si riscrive con ClosedXML, senza aprire Excel.
/// </summary>
internal static class ExcelReportWriter
{
    /// Colonne per coppia nel foglio Pit (tempo + peso).
    public const int PitColumnsPerCar = 2;

    /// <summary>
    /// Scrive celle puntuali sui fogli dati: 'file' se il file non è aperto in Excel,
    /// 'live' se si scrive nell'istanza Excel in esecuzione.
    /// </summary>
    public static string WriteCells(string path, string lapSheet, string pitSheet, List<CellUpdate> updates)
    {
        if (!File.Exists(path)) throw new FileNotFoundException("File Excel non trovato", path);
        if (CanOpenForWrite(path))
        {
            WriteCellsFile(path, lapSheet, pitSheet, updates);
            return "file";
        }
        WriteCellsLive(path, lapSheet, pitSheet, updates);
        return "live";
    }

    private static void WriteCellsFile(string path, string lapSheet, string pitSheet, List<CellUpdate> updates)
    {
        // Copia condivisa prima di aprire: il file resta accessibile ad altri processi.
        MemoryStream copy = new MemoryStream();
        // The broad sharing flags let the read succeed even when another process holds the file
        // open.
        using (FileStream src = File.Open(path, FileMode.Open, FileAccess.Read,
            FileShare.Read | FileShare.Write | FileShare.Delete))
        {
            src.CopyTo(copy);
        }
        // The copy is rewound so that ClosedXML reads it from the start.
        copy.Position = 0;
        using (XLWorkbook wb = new XLWorkbook(copy))
        {
            if (!wb.TryGetWorksheet(lapSheet, out IXLWorksheet lapWs)) throw new SheetMissingException(lapSheet);
            if (!wb.TryGetWorksheet(pitSheet, out IXLWorksheet pitWs)) throw new SheetMissingException(pitSheet);
            foreach (CellUpdate u in updates)
            {
                IXLCell cell = (u.Pit ? pitWs : lapWs).Cell(u.Row, u.Col);
                if (u.Format != null) cell.Style.NumberFormat.Format = u.Format;
                cell.Value = u.Value;
            }
            // SaveAs rigenera il file con gli stili passati attraverso ClosedXML.
            wb.SaveAs(path);
        }
    }

    private static void WriteCellsLive(string path, string lapSheet, string pitSheet, List<CellUpdate> updates)
    {
        // Binding dinamico verso l'Excel COM: niente riferimenti PIA nel compilato.
        dynamic app = Marshal.BindToMoniker(path);
        dynamic lapWs = FindSheetLive(app, lapSheet);
        dynamic pitWs = FindSheetLive(app, pitSheet);
        // These checks run outside the try, so a missing sheet is not wrapped in
        // InvalidOperationException.
        if (lapWs == null) throw new SheetMissingException(lapSheet);
        if (pitWs == null) throw new SheetMissingException(pitSheet);
        try
        {
            foreach (CellUpdate u in updates)
            {
                dynamic cell = (u.Pit ? pitWs : lapWs).Cells[u.Row, u.Col];
                if (u.Format != null) cell.NumberFormat = u.Format;
                cell.Value2 = u.Value;
            }
        }
        catch (Exception e)
        {
            throw new InvalidOperationException("Excel live, scrittura celle: " + e.Message, e);
        }
    }

    private static dynamic FindSheetLive(dynamic wb, string sheetName)
    {
        foreach (dynamic ws in wb.Worksheets)
        {
            // Sheet names are compared ignoring case.
            if (string.Equals((string)ws.Name, sheetName, StringComparison.OrdinalIgnoreCase)) return ws;
        }
        return null;
    }

    /// <summary>
    /// Scrive il report: 'file' se la destinazione non è aperta in Excel,
    /// 'live' se si aggiorna il workbook dell'istanza Excel in esecuzione.
    /// </summary>
    public static string Write(string path, string lapSheet, string pitSheet, ReportSnapshot snap)
    {
        // Unlike WriteCells, a missing file is not an error here: it goes the file route and a new
        // workbook is created.
        if (!File.Exists(path) || CanOpenForWrite(path))
        {
            WriteFile(path, lapSheet, pitSheet, snap);
            return "file";
        }
        WriteLive(path, lapSheet, pitSheet, snap);
        return "live";
    }

    /// <summary>
    /// True only if the file can be opened exclusively for read and write. An IOException, such as
    /// a sharing violation while Excel holds the file, means use the live route. Other exceptions
    /// are not caught and reach the caller.
    /// </summary>
    private static bool CanOpenForWrite(string path)
    {
        try
        {
            using (FileStream _ = File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
            return true;
        }
        catch (IOException)
        {
            return false;
        }
    }

    private static void WriteFile(string path, string lapSheet, string pitSheet, ReportSnapshot snap)
    {
        string dir = Path.GetDirectoryName(path);
        // A bare file name has no directory, so nothing is created.
        if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);

        XLWorkbook wb;
        if (File.Exists(path))
        {
            // Copia condivisa: Excel può tenere il file aperto in lettura.
            MemoryStream ms = new MemoryStream();
            using (FileStream fs = File.Open(path, FileMode.Open, FileAccess.Read,
                FileShare.Read | FileShare.Write | FileShare.Delete))
            {
                fs.CopyTo(ms);
            }
            ms.Position = 0;
            wb = new XLWorkbook(ms);
        }
        else
        {
            wb = new XLWorkbook();
        }
        using (wb)
        {
            // The Lap sheet has one column per car and no number formats. The Pit sheet uses
            // PitColumnsPerCar columns and PitFormats.
            FillSheetFile(wb, lapSheet, snap.Cars, 1, null, snap.LapValues, snap.MaxLap);
            FillSheetFile(wb, pitSheet, snap.Cars, PitColumnsPerCar, PitFormats, snap.PitValues, snap.MaxPit);
            wb.SaveAs(path);
        }
    }

    private static void FillSheetFile(
        XLWorkbook wb, string sheetName, List<string> cars, int width,
        string[] formats, Dictionary<string, Dictionary<int, double[]>> values, int maxRow)
    {
        if (!wb.TryGetWorksheet(sheetName, out IXLWorksheet ws)) ws = wb.AddWorksheet(sheetName);

        // Pulizia del rettangolo precedente (fino all'ultima cella usata) prima di
        // riscrivere i dati da zero.
        IXLCell last = ws.LastCellUsed();
        if (last != null)
        {
            int lastRow = last.Address.RowNumber;
            int lastCol = last.Address.ColumnNumber;
            // Row 1 from column B and column A from row 2 are cleared, so A1 is never touched.
            // Only contents are cleared and number formats stay.
            if (lastCol >= 2) ws.Range(1, 2, lastRow, lastCol).Clear(XLClearOptions.Contents);
            if (lastRow >= 2) ws.Range(2, 1, lastRow, 1).Clear(XLClearOptions.Contents);
        }

        // Car i's block starts at column i*width+2, because column A holds row numbers. On the Pit
        // sheet, width 2 puts car 0 at column 2 and car 1 at column 4.
        for (int i = 0; i < cars.Count; i++) ws.Cell(1, i * width + 2).Value = cars[i];
        // Row r of the data goes to sheet row r+1, under the header row.
        for (int r = 1; r <= maxRow; r++) ws.Cell(r + 1, 1).Value = r;

        if (formats != null && maxRow > 0)
        {
            for (int i = 0; i < cars.Count; i++)
            {
                for (int s = 0; s < width && s < formats.Length; s++)
                {
                    // A null format leaves that column's existing cell format.
                    if (formats[s] == null) continue;
                    int col = i * width + 2 + s;
                    ws.Range(2, col, maxRow + 1, col).Style.NumberFormat.Format = formats[s];
                }
            }
        }

        for (int i = 0; i < cars.Count; i++)
        {
            // A car with no values keeps its header and leaves its columns empty.
            if (!values.TryGetValue(cars[i], out Dictionary<int, double[]> colVals)) continue;
            foreach (KeyValuePair<int, double[]> kv in colVals)
            {
                for (int s = 0; s < width && s < kv.Value.Length; s++)
                    ws.Cell(kv.Key + 1, i * width + 2 + s).Value = kv.Value[s];
            }
        }
    }

    private static void WriteLive(string path, string lapSheet, string pitSheet, ReportSnapshot snap)
    {
        dynamic app = Marshal.BindToMoniker(path);
        FillSheetLive(app, lapSheet, snap.Cars, 1, null, snap.LapValues, snap.MaxLap);
        FillSheetLive(app, pitSheet, snap.Cars, PitColumnsPerCar, PitFormats, snap.PitValues, snap.MaxPit);
    }

    /// Stessa riscrittura per l'istanza Excel in esecuzione. Bulk: un array di valori
    /// per foglio invece di migliaia di chiamate COM, la formattazione per colonna.
    private static void FillSheetLive(
        dynamic wb, string sheetName, List<string> cars, int width,
        string[] formats, Dictionary<string, Dictionary<int, double[]>> values, int maxRow)
    {
        // Il giro è registrato a passi: se fallisce il messaggio dice quale passo.
        string step = "ricerca foglio";
        try
        {
            // The lambda updates the captured step, so the catch reports the last step reached.
            Action<string> setStep = (string s) => step = s;
            FillSheetLiveCore(wb, sheetName, cars, width, formats, values, maxRow, setStep);
        }
        catch (Exception e)
        {
            throw new InvalidOperationException(
                "Excel live, foglio '" + sheetName + "', passo '" + step + "': " + e.Message, e);
        }
    }

    private static void FillSheetLiveCore(
        dynamic wb, string sheetName, List<string> cars, int width,
        string[] formats, Dictionary<string, Dictionary<int, double[]>> values, int maxRow,
        Action<string> setStep)
    {
        dynamic target = null;
        foreach (dynamic ws in wb.Worksheets)
        {
            if (string.Equals((string)ws.Name, sheetName, StringComparison.OrdinalIgnoreCase))
            {
                target = ws;
                break;
            }
        }
        if (target == null)
        {
            setStep.Invoke("creazione foglio");
            // A missing sheet is appended after the last existing sheet.
            target = wb.Worksheets.Add(After: wb.Worksheets[wb.Worksheets.Count]);
            target.Name = sheetName;
        }

        // Pulizia del rettangolo precedente.
        setStep.Invoke("pulizia");
        dynamic used = target.UsedRange;
        // UsedRange need not start at A1, so the last row and column come from its start plus its
        // size minus one. On an empty sheet it is just A1, and nothing is cleared.
        int firstRow = (int)used.Row;
        int firstCol = (int)used.Column;
        int lastRow = firstRow + (int)used.Rows.Count - 1;
        int lastCol = firstCol + (int)used.Columns.Count - 1;
        if (lastCol >= 2) target.Range(target.Cells[1, 2], target.Cells[lastRow, lastCol]).ClearContents();
        if (lastRow >= 2) target.Range(target.Cells[2, 1], target.Cells[lastRow, 1]).ClearContents();

        int cols = cars.Count;
        int total = cols * width;

        if (cols > 0)
        {
            setStep.Invoke("intestazioni");
            // Only the first column of each car's block gets the name. The other slots stay null,
            // so they are written empty.
            object[,] hdr = new object[1, total];
            for (int i = 0; i < cols; i++) hdr[0, i * width] = cars[i];
            // The header range spans columns 2 to total+1. With 3 cars of width 2 that is columns
            // 2 to 7.
            dynamic hdrRange = target.Range(target.Cells[1, 2], target.Cells[1, total + 1]);
            hdrRange.NumberFormat = "@"; // intestazioni come testo
            hdrRange.Value2 = hdr;
        }

        if (maxRow > 0)
        {
            setStep.Invoke("valori");
            // Column 0 of the array maps to sheet column A, so car values sit at i*width+1+s. For
            // car 1 with s=1 and width 2 that is array column 4, which is sheet column 5.
            object[,] vals = new object[maxRow, total + 1];
            for (int r = 1; r <= maxRow; r++) vals[r - 1, 0] = r;
            for (int i = 0; i < cols; i++)
            {
                if (!values.TryGetValue(cars[i], out Dictionary<int, double[]> colVals)) continue;
                foreach (KeyValuePair<int, double[]> kv in colVals)
                {
                    // Keys outside 1..maxRow are skipped because the array has only maxRow rows.
                    if (kv.Key < 1 || kv.Key > maxRow) continue;
                    for (int s = 0; s < width && s < kv.Value.Length; s++) vals[kv.Key - 1, i * width + 1 + s] = kv.Value[s];
                }
            }

            if (formats != null)
            {
                for (int i = 0; i < cols; i++)
                {
                    for (int s = 0; s < width && s < formats.Length; s++)
                    {
                        if (formats[s] == null) continue;
                        int col = i * width + 2 + s;
                        dynamic colRange = target.Range(target.Cells[2, col], target.Cells[maxRow + 1, col]);
                        colRange.NumberFormat = formats[s];
                    }
                }
            }

            dynamic valRange = target.Range(target.Cells[2, 1], target.Cells[maxRow + 1, total + 1]);
            // One COM call writes the whole block, row numbers included.
            valRange.Value2 = vals;
        }
    }

    // Formati numerici per coppia (tempo, peso) nel Pit: null lascia il formato della cella.
    public static readonly string[] PitFormats = new string[2];
}
