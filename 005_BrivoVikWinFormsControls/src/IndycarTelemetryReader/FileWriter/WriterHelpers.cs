/*
 * Builds the output file path for an export mode, always under outputPath\logFileName with
 * backslash separators. Per-car modes add a Car<number> folder, and the per-lap mode puts lap,
 * stint, stint lap, lap time and a fastest-lap marker into the file name.
 */
using System;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter;

public static class WriterHelpers
{
    public static string GetFilePath(string outputPath, string logFileName, eCsvFileExportTypes exportType, Car car, Lap lap, string extension)
    {
        switch (exportType)
        {
            case eCsvFileExportTypes.SingleFile:
                // Car and lap are not read for this mode.
                return $"{outputPath}\\{logFileName}\\TelemetryFile.{extension}";
            case eCsvFileExportTypes.OneFilePerCar:
                return $"{outputPath}\\{logFileName}\\Car{car.Number}\\Car{car.Number}.{extension}";
            case eCsvFileExportTypes.OneFilePerStint:
                return $"{outputPath}\\{logFileName}\\Car{car.Number}\\Car{car.Number} Stint{lap.StintNumber}.{extension}";
            case eCsvFileExportTypes.OneFilePerCarPerLap:
                // ':' and '.' become '-', so a TimeSpan of 1:23.456 prints as 00:01:23.4560000 and
                // becomes 00-01-23-4560000.
                var lapTime = lap.LapTime.ToString().Replace(":", "-").Replace(".", "-");
                var lapCategory = "";
                if (lap.FastestLapForStint)
                {
                    lapCategory = "#";
                }

                // Checked after the stint flag, so a lap that is fastest for the car gets ## even
                // when it is also fastest in its stint.
                if (lap.FastestLapForCar)
                {
                    lapCategory = "##";
                }

                return $"{outputPath}\\{logFileName}\\Car{car.Number}\\Car{car.Number} Lap{lap.Number} Stint{lap.StintNumber} StintLap{lap.StintLapNumber} {lapTime}{lapCategory}.{extension}";
            case eCsvFileExportTypes.NoneSelected:
            default:
                // NoneSelected and any unlisted value throw NotImplementedException.
                throw new NotImplementedException();
        }
    }
}
