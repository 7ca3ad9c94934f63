/*
 * Stores one lap's timing, stint and position data, and the raw telemetry records collected during
 * it. GetUniqueTelemetryRecords picks the records for one source and removes duplicate timestamps;
 * both writers read lap data through it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public class Lap
	{
		public Lap(TimeSpan startSessionTime, int stintNumber)
		{
			StartLapTime = startSessionTime;
			StintNumber = stintNumber;
		}

		public int? Number { get; set; }
		public int StintNumber { get; set; }

		public int StintLapNumber { get; set; }

		public TimeSpan StartLapTime { get; set; }

		public TimeSpan EndLapTime { get; set; }

		/// <summary>
		/// EndLapTime defaults to zero, so a lap that started at 10:00 and was never given an end
		/// time reports a lap time of minus ten minutes.
		/// </summary>
		public TimeSpan LapTime => EndLapTime - StartLapTime;
		public string DbLapId { get; set; }
		public bool FastestLapForCar { get; set; }
		public bool FastestLapForStint { get; set; }
		public List<TelemetryRecord> TelemetryRecords { get; } = new List<TelemetryRecord>();

		/// <summary>
		/// Auto picks whichever source has more records, and a tie goes to "L": with 5 "X" and 5
		/// "L", the "L" records are used. DistinctBy then keeps the first record for each
		/// SessionElapsedTime, in list order. Any other source value throws.
		/// </summary>
		public List<TelemetryRecord> GetUniqueTelemetryRecords(eTelemetrySource telemetrySource)
		{
			IEnumerable<TelemetryRecord> records;
			
			switch (telemetrySource)
			{
				case eTelemetrySource.L:
					records = TelemetryRecords.Where(x => x.TelemetrySource == "L");
					break;

				case eTelemetrySource.X:
					records = TelemetryRecords.Where(x => x.TelemetrySource == "X");
					break;

				case eTelemetrySource.Auto:
					var xRecords = TelemetryRecords.Where(x => x.TelemetrySource == "X").ToList();
					var lRecords = TelemetryRecords.Where(x => x.TelemetrySource == "L").ToList();

					if (xRecords.Count() > lRecords.Count())
						records = xRecords;
					else
						records = lRecords;

					break;

				default:
					throw new System.NotImplementedException($"eTelemetrySource {telemetrySource} not implemented");
			}

			return records.DistinctBy(x => x.SessionElapsedTime).ToList();
		}
	}
}
