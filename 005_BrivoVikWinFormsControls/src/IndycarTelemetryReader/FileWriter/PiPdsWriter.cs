/*
 * Converts each car's laps into in-memory data files and writes them as "pds" files through
 * PiFileWriter, either one per stint or one per lap. WriteFile creates each car's folder, then
 * calls the export for the configured split. Each export gathers unique telemetry records for the
 * selected source, fills an InMemoryDataFile with car, driver and venue details, adds ten channels
 * through AddDataToFile, and writes the result to the path from WriterHelpers.GetFilePath.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BeldeVel.DataFileAccess.Pi;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.Models;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter
{
	public class PiPdsWriter : IFileWriter
	{
		private eTelemetrySource _telemetrySource;
		private string _trackName;
		private string _outputPath;
		private string _logFileName;
		private eCsvFileExportTypes _exportType;
		/// <summary>
		/// When false, the per-lap export leaves lap files that already exist on disk untouched.
		/// </summary>
		private bool _reExportExistingFiles;

		public PiPdsWriter(string trackName, string outputPath, string logFileName, eCsvFileExportTypes exportType, eTelemetrySource telemetrySource, bool reExportExistingFiles)
		{
			_telemetrySource = telemetrySource;
			_trackName = trackName;
			_outputPath = outputPath;
			_logFileName = logFileName;
			_exportType = exportType;
			_reExportExistingFiles = reExportExistingFiles;
		}

		public void WriteFile(Dictionary<string, Car> cars)
		{
			foreach (var car in cars.Values)
			{
				Directory.CreateDirectory($"{_outputPath}\\{_logFileName}\\Car{car.Number}");

				// Only the stint and per-lap splits produce files; any other export type only
				// creates the car folder.
				switch (_exportType)
				{
					case eCsvFileExportTypes.OneFilePerStint:
						ExportOneFilePerStint(car);
						break;

					case eCsvFileExportTypes.OneFilePerCarPerLap:
						ExportOneFilePerLap(car);
						break;
				}
			}
		}

		private void ExportOneFilePerStint(Car car)
		{
			// GroupBy keeps stints in the order they first appear, and laps inside each stint stay
			// in their original order.
			var stints = car.Laps.GroupBy(x => x.StintNumber).ToList();

			foreach (var stint in stints)
			{
				// The stint's first lap supplies the lap details for both the file path and the
				// start lap number.
				string outputFileName = WriterHelpers.GetFilePath(_outputPath, _logFileName, eCsvFileExportTypes.OneFilePerStint, car, stint.First(), "pds");

				var stintFile = new InMemoryDataFile();

				stintFile.InMemoryFileProperties.CarId = car.Number;
				stintFile.InMemoryFileProperties.DriverName = car.DriverName;
				stintFile.InMemoryFileProperties.VenueName = _trackName;
				stintFile.InMemoryFileProperties.OutingNumber = stint.First().StintNumber;
				// A first lap with no number records start lap 0.
				stintFile.InMemoryFileProperties.StartLapNumber = stint.First().Number.GetValueOrDefault();

				// Each lap is de-duplicated on its own, so records that share a session time
				// across two laps both stay in the stint file.
				var records = new List<TelemetryRecord>();
				foreach (var lap in stint)
				{
					records.AddRange(lap.GetUniqueTelemetryRecords(_telemetrySource));
				}

				AddDataToFile(stintFile, stint.First(), records);

				// Unlike the per-lap export, this path writes the file without checking whether it
				// already exists.
				var writer = new PiFileWriter(new PiFileWriterOptions() { OpenWrittenFile = false });
				writer.WriteFile(outputFileName, stintFile);
			}
		}

		private void ExportOneFilePerLap(Car car)
		{
			foreach (var lap in car.Laps)
			{
				var records = lap.GetUniqueTelemetryRecords(_telemetrySource);
				// Laps with 20 or fewer unique records are skipped: a lap with 20 records gets no
				// file and one with 21 gets one.
				if (records.Count > 20)
				{
					string outputFileName = WriterHelpers.GetFilePath(_outputPath, _logFileName,
						eCsvFileExportTypes.OneFilePerCarPerLap, car, lap, "pds");

					if (_reExportExistingFiles || !File.Exists(outputFileName))
					{
						InMemoryDataFile lapFile = new InMemoryDataFile();

						lapFile.InMemoryFileProperties.CarId = car.Number;
						lapFile.InMemoryFileProperties.DriverName = car.DriverName;
						lapFile.InMemoryFileProperties.VenueName = _trackName;

						AddDataToFile(lapFile, lap, records);

						var writer = new PiFileWriter(new PiFileWriterOptions() { OpenWrittenFile = false });
						writer.WriteFile(outputFileName, lapFile);
					}
				}
			}
		}

		/// <summary>
		/// Every channel is built from the same record list in the same order, so sample i in each
		/// channel comes from record i.
		/// </summary>
		private void AddDataToFile(InMemoryDataFile dataFile, Lap lap, List<TelemetryRecord> telemetryRecords)
		{
			dataFile.InMemoryChannelProperties.Add(GetChannel("Speed", BeldeVel.Core.Units.eDimension.Velocity, "mph", telemetryRecords, x => x.Speed));
			dataFile.InMemoryChannelProperties.Add(GetChannel("Distance", BeldeVel.Core.Units.eDimension.Distance, "m", telemetryRecords, x => x.LapDistance));
			dataFile.InMemoryChannelProperties.Add(GetChannel("RPM", BeldeVel.Core.Units.eDimension.EngineSpeed, "rpm", telemetryRecords, x => x.RPM));
			dataFile.InMemoryChannelProperties.Add(GetChannel("Gear", BeldeVel.Core.Units.eDimension.NoDimension, null, telemetryRecords, x => x.Gear));
			dataFile.InMemoryChannelProperties.Add(GetChannel("Throttle", BeldeVel.Core.Units.eDimension.Throttle, "%", telemetryRecords, x => x.Throttle));
			dataFile.InMemoryChannelProperties.Add(GetChannel("Brake", BeldeVel.Core.Units.eDimension.Pressure, "bar", telemetryRecords, x => x.Brake));
			dataFile.InMemoryChannelProperties.Add(GetChannel("Steering", BeldeVel.Core.Units.eDimension.Angle, "deg", telemetryRecords, x => x.Steering));
			dataFile.InMemoryChannelProperties.Add(GetChannel("PctRemain", BeldeVel.Core.Units.eDimension.Throttle, "%", telemetryRecords, x => x.PctRemain));
			dataFile.InMemoryChannelProperties.Add(GetChannel("DeployActive", BeldeVel.Core.Units.eDimension.NoDimension, "", telemetryRecords, x => x.DeployActive));
			dataFile.InMemoryChannelProperties.Add(GetChannel("RegenActive", BeldeVel.Core.Units.eDimension.NoDimension, "", telemetryRecords, x => x.RegenActive));
		}

		/// <summary>
		/// Each channel is marked irregular-rate with frequency 10 and a sample count equal to the
		/// record count. Int fields such as RPM and Gear widen to double through the selector, and
		/// null values stay null in Data.
		/// </summary>
		private InMemoryChannelProperties GetChannel(string name, BeldeVel.Core.Units.eDimension dimension, string unit, List<TelemetryRecord> telemetryRecords, Func<TelemetryRecord, double?> getValueFromRecord)
		{
			var result = new InMemoryChannelProperties()
			{
				Name = name,
				DataType = BeldeVel.DataFileAccess.Core.eChannelDataType.ContinuousIrregularDataRate,
				Frequency = 10,
				Dimension = dimension,
				Unit = unit,
				SampleCount = telemetryRecords.Count
			};

			result.Data.AddRange(telemetryRecords.Select(x => getValueFromRecord(x)));

			return result;
		}
	}
}
