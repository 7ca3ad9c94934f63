/*
 * Implements ILogReader; its ProcessLine splits each line on the broken-bar character into fields,
 * and the class keeps a session start time and a list of start/finish line names as reader state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

internal class F1LogReader : ILogReader
{
    public void ProcessFile(IEnumerable<string> lines, IFileWriter writer)
    {
    }

    private static readonly char[] _delimter = { '¦' };

    private TimeSpan _sessionStartTimeUtc;
    private List<string> _startFinishLines = new();

    private void ProcessLine(string line, List<Record> records)
    {
        var contentParts = line.Split(_delimter).ToArray();
    }
}
