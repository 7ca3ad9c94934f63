/*
 * Parses a '¦'-delimited timing log into typed records and hands them on for lap building and
 * output. ProcessFile feeds each distinct line to ProcessLine, which dispatches on the first
 * field: $P telemetry, $L line crossings, $C completed laps and $E entries become records, while
 * $H, $U and $T set reader state (session start time, start/finish line names, track name) once
 * each. That state is shared across lines, so log order matters: a $U line must come before the $L
 * lines it filters, and $H before the $P record that fixes the time zone. The records, the UTC
 * session start and the line names go to Parser, and Parser's car dictionary goes to the
 * IFileWriter.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

public class LogReader : ILogReader
{
    /// <summary>
    /// Field separator for every record line; a line with no separator splits into one field, so
    /// index 0 always exists.
    /// </summary>
    private static readonly char[] _delimter = { '¦' };
    private eTelemetrySource _telemetrySource;

    public LogReader()
    {
    }

    /// <summary>
    /// The source chosen here decides which $P lines ProcessLine keeps; the parameterless
    /// constructor leaves it at the enum's default value.
    /// </summary>
    public LogReader(eTelemetrySource telemetrySource)
    {
        _telemetrySource = telemetrySource;
    }

    // index definitions for telemetry records
    private const int RECORD_TYPE = 0;
    private const int TELEMETRY_CAR_NUMBER = 1;
    private const int TELEMETRY_TIME_OF_DAY = 6;
    private const int TELEMETRY_SOURCE = 7;
    private const int TELEMETRY_SPEED = 8;
    private const int TELEMETRY_RPM = 9;
    private const int TELEMETRY_GEAR = 10;
    private const int TELEMETRY_THROTTLE = 11;
    private const int TELEMETRY_BRAKE = 12;
    private const int TELEMETRY_STEERING = 13;

    /// <summary>
    /// Offsets for $L lines, counted from the record type at index 0.
    /// </summary>
    private const int LINE_CROSSING_TYPE = 6;
    private const int LINE_CROSSING_CAR_NUMBER = 4;
    private const int LINE_CROSSING_TRACK_STATUS = 9;

    private const int COMPLETED_LAPS = 7;
    private const int COMPLETED_LAPS_CAR_NUMBER = 5;
    private const int COMPLETED_LAPS_LAST_LAPTIME = 9;
    private const int COMPLETED_LAPS_TRACK_STATUS = 20;
    /// <summary>
    /// Used for $L lines, where it holds the hex elapsed time, although it sits with the $C
    /// offsets.
    /// </summary>
    private const int LINE_CROSSING_ELAPSED = 8;

    /// <summary>
    /// Index 4 is also the field checked for "G" on $H lines.
    /// </summary>
    private const int TRACK_NAME = 4;

    private const int ENTRY_CAR_NUMBER = 4;
    private const int ENTRY_DRIVER_NAME = 6;

    /// <summary>
    /// Time of day of the $H session start; its hour is compared with telemetry hours to pick a
    /// zone.
    /// </summary>
    private TimeSpan _sessionStartLocalTimeOffset;
    /// <summary>
    /// Stays zero until CalculateTimeZone matches an offset of 4 to 7 hours, and is handed to
    /// Parser as it stands.
    /// </summary>
    private TimeSpan _sessionStartTimeUtc;
    private DateTime _sessionStartLocalTime;
    /// <summary>
    /// Each of these flags makes its header record count only the first time it appears.
    /// </summary>
    private bool _gotSessionStartTime;
    private bool _gotTimeZone;
    private bool _gotStartFinishLines;
    private bool _gotTrackName;
    private string _trackName;
    /// <summary>
    /// Names marked with '*' on the first $U line; $L crossings at other lines are dropped unless
    /// their type is PI.
    /// </summary>
    private List<string> _startFinishLines = new();

    /// <summary>
    ///     Convert radians to degrees.
    /// </summary>
    /// <param name="radian">Value to convert</param>
    /// <returns>Angle in degrees</returns>
    private static double ConvertRadiansToDegrees(double radian)
    {
        // Example: π/2 radians gives 90 degrees.
        return 180.0 / Math.PI * radian;
    }

    private static bool CheckTODValidity(TelemetryRecord telemetryRecord)
    {
        return true;
    }


    private static int ConvertHexToInt(string hexValue)
    {
        // Parses hex text and throws FormatException on anything else; "1A" gives 26.
        return int.Parse(hexValue, NumberStyles.HexNumber);
    }

    /// <summary>
    /// Also matches an empty string, so an empty car number passes the $P check.
    /// </summary>
    private readonly System.Text.RegularExpressions.Regex _carNumbersOnly = new("^[0-9]*$");

    private static TimeSpan HexTimeToTimeSpan(string hexValue)
    {
        // The hex count is divided by ten with integer division before becoming milliseconds:
        // "3E8" (1000) gives 100 ms and "3E7" (999) gives 99 ms, so the field counts tenths of a
        // millisecond.
        return TimeSpan.FromMilliseconds(int.Parse(hexValue, NumberStyles.HexNumber) / 10);
    }

    public void CalculateTimeZone(TelemetryRecord telemetryRecord)
    {
        // Acts once, on the first kept telemetry record after a session start time is known;
        // records seen before any $H leave the zone unset.
        if (!_gotTimeZone && _gotSessionStartTime)
        {
            // Hour difference between the record's time of day and the session start, wrapped into
            // 0 to 23: telemetry at 18:xx with a start at 14:xx gives 4, and 02:xx with a start at
            // 21:xx gives -19 + 24 = 5.
            var offSet = telemetryRecord.SessionElapsedTime.Hours - _sessionStartLocalTimeOffset.Hours;
            if (offSet < 0)
            {
                offSet += 24;
            }

            // Offsets 4 to 7 select the Eastern, Central, Mountain or Pacific zone; any other
            // offset leaves _sessionStartTimeUtc unchanged.
            switch (offSet)
            {
                case 4:
                    // FindSystemTimeZoneById throws TimeZoneNotFoundException when the machine has
                    // no zone with this id.
                    var easternZone = TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time");
                    _sessionStartTimeUtc = TimeZoneInfo.ConvertTimeToUtc(_sessionStartLocalTime, easternZone).TimeOfDay;
                    break;
                case 5:
                    var centralZone = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time");
                    _sessionStartTimeUtc = TimeZoneInfo.ConvertTimeToUtc(_sessionStartLocalTime, centralZone).TimeOfDay;

                    break;
                case 6:
                    var mountainZone = TimeZoneInfo.FindSystemTimeZoneById("Mountain Standard Time");
                    _sessionStartTimeUtc = TimeZoneInfo.ConvertTimeToUtc(_sessionStartLocalTime, mountainZone).TimeOfDay;

                    break;
                case 7:
                    var pacificZone = TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time");
                    _sessionStartTimeUtc = TimeZoneInfo.ConvertTimeToUtc(_sessionStartLocalTime, pacificZone).TimeOfDay;
                    break;
            }

            // Set even when no case matched, so the zone is never tried again for this reader.
            _gotTimeZone = true;
        }
    }

    private void GetSessionStartTime(string hexValue)
    {
        // The hex field holds whole Unix seconds; int.Parse with HexNumber throws on non-hex text.
        var epochTime = int.Parse(hexValue, NumberStyles.HexNumber);
        // Both fields come from the same instant: the full date and time feeds the conversion in
        // CalculateTimeZone, and its time of day gives the hour compared with telemetry.
        _sessionStartLocalTime = DateTimeOffset.FromUnixTimeSeconds(epochTime).DateTime;
        _sessionStartLocalTimeOffset = DateTimeOffset.FromUnixTimeSeconds(epochTime).DateTime.TimeOfDay;
        _gotSessionStartTime = true;
    }

    public void DetectStartFinishLines(string inputString)
    {
        // Collects each word directly followed by '*' and strips the star, so "SF*¦PI¦S1*" gives
        // SF and S1; the whole line is scanned, so any field can supply a name.
        var matches = System.Text.RegularExpressions.Regex.Matches(inputString, @"(\w+)\*")
            .Cast<System.Text.RegularExpressions.Match>()
            .Select(m => m.Value.Replace("*", string.Empty))
            .ToList();

        // Replaces any earlier list rather than adding to it.
        _startFinishLines = matches;
    }

    public void ProcessFile(IEnumerable<string> lines, IFileWriter writer)
    {
        // process lines
        var records = new List<Record>();

        // Holds hash codes of lines already seen, so an exact repeat of a line is parsed only
        // once.
        var uniqueSet = new HashSet<int>();

        foreach (var line in lines)
        {
            var hash = line.GetHashCode();
            if (uniqueSet.Contains(hash) == false)
            {
                uniqueSet.Add(hash);
                ProcessLine(line, records);
            }
        }

        // Distinct() doesn't work because there are spurious records e.g
        // $P, 2, 46¦P, 2, alivetiming
        // $P, 2, 46¦P, 2, alivetiming¦$P, 2, 46¦P, 2, alivetiming

        var parser = new Parser(_sessionStartTimeUtc, _startFinishLines, _telemetrySource);
        var cars = parser.Process(records);

        try
        {
            // The writer receives the dictionary Parser returns; any exception it throws reaches
            // the caller of ProcessFile.
            writer.WriteFile(cars);
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    private void ProcessLine(string line, List<Record> records)
    {
        // Empty fields are kept, so field positions stay fixed for the index constants.
        var contentParts = line.Split(_delimter).ToArray();

        // Auto accepts both sources; any other value leaves the list empty and every $P line is
        // dropped.
        var sources = new List<string>();
        if (_telemetrySource == eTelemetrySource.L)
        {
            sources.Add("L");
        }
        else if (_telemetrySource == eTelemetrySource.X)
        {
            sources.Add("X");
        }
        else if (_telemetrySource == eTelemetrySource.Auto)
        {
            sources.Add("L");
            sources.Add("X");
        }

        if (contentParts[RECORD_TYPE] == "$P")
        {
            // Short lines, other sources and non-numeric car numbers are dropped before any field
            // is converted. The Convert calls use the invariant culture and throw on malformed text.
            if (contentParts.Length < 14 ||
                !sources.Contains(contentParts[TELEMETRY_SOURCE]) ||
                !_carNumbersOnly.IsMatch(contentParts[TELEMETRY_CAR_NUMBER]))
            {
                return;
            }

            // Field 6 is a time of day, and steering arrives in radians and is stored in degrees.
            var telemetryRecord = new TelemetryRecord(contentParts[TELEMETRY_CAR_NUMBER],
                TimeSpan.Parse(contentParts[TELEMETRY_TIME_OF_DAY], CultureInfo.InvariantCulture),
                Convert.ToDouble(contentParts[TELEMETRY_SPEED], CultureInfo.InvariantCulture),
                Convert.ToInt32(contentParts[TELEMETRY_RPM], CultureInfo.InvariantCulture),
                Convert.ToInt32(contentParts[TELEMETRY_GEAR], CultureInfo.InvariantCulture),
                Convert.ToDouble(contentParts[TELEMETRY_THROTTLE], CultureInfo.InvariantCulture),
                Convert.ToDouble(contentParts[TELEMETRY_BRAKE], CultureInfo.InvariantCulture),
                ConvertRadiansToDegrees(Convert.ToDouble(contentParts[TELEMETRY_STEERING], CultureInfo.InvariantCulture)),
                contentParts[TELEMETRY_SOURCE]
            );

            if (CheckTODValidity(telemetryRecord))
            {
                // Called for every kept record but acts only once; see CalculateTimeZone.
                CalculateTimeZone(telemetryRecord);
                records.Add(telemetryRecord);
            }
        }
        else if (contentParts[RECORD_TYPE] == "$L")
        {
            // Index 9 must exist; crossings at lines outside the $U list are skipped, except those
            // of type PI.
            if (contentParts.Length > LINE_CROSSING_TRACK_STATUS &&
                (_startFinishLines.Contains(contentParts[LINE_CROSSING_TYPE]) || contentParts[LINE_CROSSING_TYPE] == "PI"))
            {
                var lineRecord = new LineRecord(contentParts[LINE_CROSSING_CAR_NUMBER],
                    contentParts[LINE_CROSSING_TYPE],
                    (eMultiLoopTrackStatus)Enum.Parse(typeof(eMultiLoopTrackStatus), contentParts[LINE_CROSSING_TRACK_STATUS]),
                    HexTimeToTimeSpan(contentParts[LINE_CROSSING_ELAPSED])
                );
                records.Add(lineRecord);
            }
        }
        else if (contentParts[RECORD_TYPE] == "$C")
        {
            // Index 20, the track status, is the highest field read, so shorter lines are skipped.
            if (contentParts.Length <= COMPLETED_LAPS_TRACK_STATUS)
            {
                return;
            }
            // Lap count and last lap time are hex, and the lap time uses the same
            // tenth-of-a-millisecond scaling as $L elapsed times.
            var completedLapRecord = new CompletedLapRecord(contentParts[COMPLETED_LAPS_CAR_NUMBER],
                ConvertHexToInt(contentParts[COMPLETED_LAPS]),
                HexTimeToTimeSpan(contentParts[COMPLETED_LAPS_LAST_LAPTIME]),
                (eMultiLoopTrackStatus)Enum.Parse(typeof(eMultiLoopTrackStatus), contentParts[COMPLETED_LAPS_TRACK_STATUS])
            );

            records.Add(completedLapRecord);
        }
        else if (contentParts[RECORD_TYPE] == "$T")
        {
            // Only the first $T line with a fifth field sets the name.
            if (!_gotTrackName && contentParts.Length > TRACK_NAME)
            {
                _trackName = contentParts[TRACK_NAME];
                _gotTrackName = true;
            }
        }
        else if (contentParts[RECORD_TYPE] == "$E")
        {
            // Index 6, the driver name, must exist.
            if (contentParts.Length <= ENTRY_DRIVER_NAME)
            {
                return;
            }
            var entryRecord = new EntryRecord(contentParts[ENTRY_CAR_NUMBER],
                contentParts[ENTRY_DRIVER_NAME]
            );

            records.Add(entryRecord);
        }
        else if (contentParts[RECORD_TYPE] == "$H")
        {
            // Field 4 must be "G"; field 5 then holds the hex Unix start time, and only the first
            // such $H line counts.
            if (contentParts.Length > 5 && contentParts[TRACK_NAME] == "G")
            {
                if (!_gotSessionStartTime)
                {
                    var epochTimeHexString = contentParts[5];
                    GetSessionStartTime(epochTimeHexString);
                }
            }
        }
        else if (contentParts[RECORD_TYPE] == "$U")
        {
            // Only the first $U line defines the start/finish lines; later ones are ignored.
            if (!_gotStartFinishLines)
            {
                DetectStartFinishLines(line);
                _gotStartFinishLines = true;
            }
        }
    }
}
