/*
 * Writes each car's lap telemetry as CSV rows under a folder named after the log, with the file
 * split chosen at construction: one file overall, one per car, one per stint, or one per lap.
 * Every branch follows the same path: create the folder, open a writer on the path from
 * WriterHelpers.GetFilePath, write the header, then write one row per record from
 * Lap.GetUniqueTelemetryRecords for the configured source. WriteCsvHeader and WriteCsvLine must
 * keep their 15 columns in the same order.
 */
using System.Collections.Generic;
using System.IO;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter
{
	public class CsvWriter : IFileWriter
	{
		private eTelemetrySource _telemetrySource;
		private readonly eCsvFileExportTypes _exportOption;
		private string _outputPath;
		private string _logFileName;

		/// <summary>
		/// The settings are kept as given and read on each WriteFile call, so one instance can
		/// write several car sets in the same way.
		/// </summary>
		public CsvWriter(eCsvFileExportTypes exportOption, string outputPath, string logFileName, eTelemetrySource telemetrySource)
		{
			_telemetrySource = telemetrySource;
			_exportOption = exportOption;
			_outputPath = outputPath;
			_logFileName = logFileName;
		}

		public void WriteFile(Dictionary<string, Car> cars)
		{
			var carsColl = cars.Values;

			// An export option outside these four branches writes nothing and creates no folder.
			if (_exportOption == eCsvFileExportTypes.SingleFile)
			{
				// Paths are joined with backslashes, so the layout assumes Windows separators.
				Directory.CreateDirectory($"{_outputPath}\\{_logFileName}");

				using (TextWriter tw = new StreamWriter(WriterHelpers.GetFilePath(_outputPath, _logFileName, _exportOption, null, null, "csv")))
				{
					WriteCsvHeader(tw);

					foreach (var car in carsColl)
					{
						foreach (var lap in car.Laps)
						{
							var records = lap.GetUniqueTelemetryRecords(_telemetrySource);

							foreach (var record in records)
							{
								WriteCsvLine(tw, lap, record);
							}
						}
					}
				}
			}
			else if (_exportOption == eCsvFileExportTypes.OneFilePerCar)
			{
				foreach (var car in carsColl)
				{
					Directory.CreateDirectory($"{_outputPath}\\{_logFileName}\\Car{car.Number}");

					using (TextWriter tw = new StreamWriter(WriterHelpers.GetFilePath(_outputPath, _logFileName, _exportOption, car, null, "csv")))
					{
						WriteCsvHeader(tw);

						foreach (var lap in car.Laps)
						{
							var records = lap.GetUniqueTelemetryRecords(_telemetrySource);

							foreach (var record in records)
							{
								WriteCsvLine(tw, lap, record);
							}
						}
					}
				}
			}
			else if (_exportOption == eCsvFileExportTypes.OneFilePerStint)
			{
				foreach (var car in carsColl)
				{
					Directory.CreateDirectory($"{_outputPath}\\{_logFileName}\\Car{car.Number}");

					// Records whether this car has had a header written; each empty file gets one.
					bool headerSet = false;

					foreach (var lap in car.Laps)
					{
						// The stream opens in append mode, so rows from successive laps that
						// resolve to the same path build up in one file, and so does a file left
						// by an earlier run.
						using (TextWriter tw = new StreamWriter(WriterHelpers.GetFilePath(_outputPath, _logFileName, _exportOption, car, lap, "csv"), true))
						{
							// The header is written only when the file is still empty, so an
							// appended file keeps a single header row.
							if (((StreamWriter)tw).BaseStream.Length == 0)
							{
								WriteCsvHeader(tw);

								headerSet = true;
							}

							var records = lap.GetUniqueTelemetryRecords(_telemetrySource);

							foreach (var record in records)
							{
								WriteCsvLine(tw, lap, record);
							}
						}
					}
				}
			}
			else if (_exportOption == eCsvFileExportTypes.OneFilePerCarPerLap)
			{
				foreach (var car in carsColl)
				{
					Directory.CreateDirectory($"{_outputPath}\\{_logFileName}\\Car{car.Number}");

					foreach (var lap in car.Laps)
					{
						// This writer is not in append mode, so each run overwrites that lap's
						// file.
						using (TextWriter tw = new StreamWriter(WriterHelpers.GetFilePath(_outputPath, _logFileName, _exportOption, car, lap, "csv")))
						{
							WriteCsvHeader(tw);

							var records = lap.GetUniqueTelemetryRecords(_telemetrySource);

							foreach (var record in records)
							{
								WriteCsvLine(tw, lap, record);
							}
						}
					}
				}
			}
		}

		private static void WriteCsvHeader(TextWriter tw)
		{
			tw.WriteLine("Car_Number,Stint,Lap,Lap_Time,Speed,RPM,Gear,Throttle,Brake,Steering_Angle,Pct_Remain,Deploy_Active,Regen_Active,Session_Elapsed_Time,LapDistance");
		}

		private static void WriteCsvLine(TextWriter tw, Lap lap, TelemetryRecord record)
		{
			// Invariant culture keeps decimal points as dots, so values such as 1,5 cannot add
			// columns on comma-decimal locales. Null nullable values become empty fields. Steering
			// uses "#.00", so 12.345 gives "12.35" and 0 gives ".00".
			tw.WriteLine(FormattableString.Invariant($"{record.CarNumber},{lap.StintNumber},{lap.Number},{record.ElapsedLapTime},{record.Speed},{record.RPM},{record.Gear},{record.Throttle},{record.Brake},{record.Steering:#.00},{record.PctRemain},{record.DeployActive},{record.RegenActive},{record.SessionElapsedTime},{record.LapDistance}"));
		}
	}
}
