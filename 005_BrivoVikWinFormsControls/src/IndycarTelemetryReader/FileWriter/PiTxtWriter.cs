/*
 * Writes each car's laps as tab-separated text files, one per car per lap, inside a Car<number>
 * folder under the output path and log name. For every lap, WriteFile writes a fixed header, an
 * outing block, then ten channel blocks in a set order. Each block pairs a Time column with one
 * value, taken from the lap's unique telemetry records of source L only. Times are ElapsedLapTime
 * in seconds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;

public class PiTxtWriter : IFileWriter
{
    /// <summary>
    /// Written into every file's outing block as TrackName.
    /// </summary>
    private string _trackName;
    private string _outputPath;
    private string _logFileName;

    /// <summary>
    /// Stores the paths only; no folder is created until WriteFile runs.
    /// </summary>
    public PiTxtWriter(string trackName, string outputPath, string logFileName)
    {
        _trackName = trackName;
        _outputPath = outputPath;
        _logFileName = logFileName;
    }

    public void WriteFile(Dictionary<string, Car> cars)
    {
        foreach (var car in cars.Values)
        {
            // Creates the car folder and any missing parents before its lap files are opened;
            // GetFilePath below returns a path inside this same folder, and an existing folder is
            // left as it is.
            Directory.CreateDirectory($"{_outputPath}\\{_logFileName}\\Car{car.Number}");

            foreach (var lap in car.Laps)
            {
                // The per-lap export type fixes the file name pattern; see
                // WriterHelpers.GetFilePath.
                var filePath = WriterHelpers.GetFilePath(_outputPath, _logFileName, eCsvFileExportTypes.OneFilePerCarPerLap, car, lap, "txt");
                using TextWriter tw = new StreamWriter(filePath);
                // Block order is fixed: header, outing information, then the channels, with each
                // channel block reading the lap's L records again.
                WriteTxtHeader(tw);
                WriteOutingInformation(tw, car, _trackName);
                WriteSpeedChannel(tw, lap);
                WriteRPMChannel(tw, lap);
                WriteGearChannel(tw, lap);
                WriteThrottleChannel(tw, lap);
                WriteBrakeChannel(tw, lap);
                WriteSteeringChannel(tw, lap);
                WritePctRemainChannel(tw, lap);
                WriteDeployActiveChannel(tw, lap);
                WriteRegenActiveChannel(tw, lap);
                WriteDistanceChannel(tw, lap);
            }
        }
    }

    private static void WriteTxtHeader(TextWriter tw)
    {
        tw.WriteLine("PiToolboxVersionedASCIIDataSet");
        // The embedded CRLF plus WriteLine's own line end leaves a blank line after the version.
        tw.WriteLine("Version\t2\r\n");
    }

    private static void WriteOutingInformation(TextWriter tw, Car car, string trackName)
    {
        tw.WriteLine("{OutingInformation}");
        tw.WriteLine("CarName\t" + car.Number);
        tw.WriteLine("DriverName\t" + car.DriverName);
        tw.WriteLine("EngineTest\tFalse");
        // Lap, outing and session numbers are written as constants, not read from the car or the
        // lap.
        tw.WriteLine("FirstLapNumber\t1");
        tw.WriteLine("LongComment\t");
        tw.WriteLine("OutingNumber\t1");
        tw.WriteLine("SessionNumber\t1");
        tw.WriteLine("ShortComment\t");
        tw.WriteLine("SystemDetails\t");
        tw.WriteLine("TrackName\t" + trackName);
    }

    private static void WriteSpeedChannel(TextWriter tw, Lap lap)
    {
        // The leading CRLF puts a blank line between blocks, and the header line ends in a tab.
        tw.WriteLine("\r\n{ChannelBlock}\t");
        // Column titles carry their units in brackets; the Time column is ElapsedLapTime in
        // seconds.
        tw.WriteLine("Time\tSpeed[mph]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            // Numbers are formatted with the invariant culture, so the decimal separator is
            // always a point whatever the machine's settings.
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.Speed}"));
        }
    }

    private static void WriteRPMChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tRPM[rpm]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.RPM}"));
        }
    }

    private static void WriteGearChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tGear");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.Gear}"));
        }
    }

    private static void WriteThrottleChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tThrottle[%]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.Throttle}"));
        }
    }

    private static void WriteBrakeChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tBrake[Bar]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.Brake}"));
        }
    }

    private static void WriteSteeringChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tSteering[°]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            // Formats to two decimals with at least one integer digit: 5.456 gives 5.46 and 0.5
            // gives 0.50, while the other channels print the default shortest form.
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.Steering.Value:#0.00}"));
        }
    }

    private static void WritePctRemainChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tPctRemain[%]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.PctRemain}"));
        }
    }

    private static void WriteDeployActiveChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        // Empty brackets give the column no unit.
        tw.WriteLine("Time\tDeployActive[]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.DeployActive}"));
        }
    }

    private static void WriteRegenActiveChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tRegenActive[]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.RegenActive}"));
        }
    }

    private static void WriteDistanceChannel(TextWriter tw, Lap lap)
    {
        tw.WriteLine("\r\n{ChannelBlock}\t");
        tw.WriteLine("Time\tDistance[m]");

        foreach (var record in lap.GetUniqueTelemetryRecords(eTelemetrySource.L))
        {
            tw.WriteLine(FormattableString.Invariant($"{record.ElapsedLapTime.TotalSeconds}\t{record.LapDistance}"));
        }
    }
}
