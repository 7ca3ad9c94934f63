/*
 * Writes output from a dictionary of Car objects keyed by string.
 */
using System.Collections.Generic;

using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;

public interface IFileWriter
{
    void WriteFile(Dictionary<string, Car> cars);
}
