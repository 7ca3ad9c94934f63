/*
 * Holds a car's number, driver, current stint and ordered laps, and reports its fastest lap time
 * from those laps.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public class Car
	{
		/// <summary>
		/// Both constructors seed one lap starting at zero time in stint 1, so Laps is never empty
		/// at first and FastestLap can take a minimum.
		/// </summary>
		public Car()
		{
			Laps.Add(new Lap(new TimeSpan(), 1));
		}

		public Car(string number)
		{
			Number = number;
			Laps.Add(new Lap(new TimeSpan(), 1));
		}

		public string Number { get; set; }
		public int StintNumber { get; set; } = 1;
		public List<Lap> Laps { get; set; } = new List<Lap>();
		public string DriverName { get; set; }
		public TimeSpan LapDelta { get; set; }

		public TimeSpan FastestLap
		{
			get
			{
				// Laps with no number or number 0 count only when no other lap exists: with laps
				// of 95 s (number 0) and 40 s (number 1), the result is 40 s.
				return Laps.Count(lap => lap.Number.HasValue && lap.Number != 0) > 0 ? Laps.Where(lap => lap.Number.HasValue && lap.Number != 0).Min(lap => lap.LapTime) : Laps.Min(lap => lap.LapTime);
			}
		}
	}
}
