/*
 * Internal contract for processing a file given as lines, with an IFileWriter supplied alongside.
 */
using System.Collections.Generic;

using BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

internal interface ILogReader
{
    void ProcessFile(IEnumerable<string> lines, IFileWriter writer);
}
