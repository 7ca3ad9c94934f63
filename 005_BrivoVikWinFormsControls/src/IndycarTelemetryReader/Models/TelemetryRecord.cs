/*
 * Holds one telemetry sample for a car: session time, speed, engine, driver inputs, steering, lap
 * distance and the source tag used to filter records.
 */
using System;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public class TelemetryRecord : Record
	{
		public TimeSpan SessionElapsedTime { get; set; }
		public TimeSpan ElapsedLapTime { get; set; }
		/// <summary>
		/// Speed, RPM, Gear, Throttle and Brake can only be set by the constructors or by
		/// subclasses.
		/// </summary>
		public double? Speed { get; protected set; }

		public int? RPM { get; protected set; }

		public int? Gear { get; protected set; }

		public double? Throttle { get; protected set; }

		public double? Brake { get; protected set; }

		public double? Steering { get; set; }

		public double? LapDistance { get; set; }

		public string TelemetrySource { get; set; }

		public double? PctRemain { get; set; }

		public int? DeployActive { get; set; }

		public int? RegenActive { get; set; }

		/// <summary>
		/// Chains to the shorter constructor, then sets PctRemain, DeployActive and RegenActive,
		/// which stay null when that constructor is used.
		/// </summary>
		public TelemetryRecord(string car, TimeSpan timeOfDay, double speed, int rpm, int gear, double throttle, double brake,
				double steering, double? pctRemain, int? deployActive, int? regenActive, string telemetrySource)
				: this(car, timeOfDay, speed, rpm, gear, throttle, brake, steering, telemetrySource)
		{
			PctRemain = pctRemain;
			DeployActive = deployActive;
			RegenActive = regenActive;
		}

		/// <summary>
		/// The timeOfDay argument becomes SessionElapsedTime. ElapsedLapTime stays zero and
		/// LapDistance stays null until set after construction.
		/// </summary>
		public TelemetryRecord(string car, TimeSpan timeOfDay, double speed, int rpm, int gear, double throttle,
				double brake, double steering, string telemetrySource)
		{
			CarNumber = car;
			SessionElapsedTime = timeOfDay;
			Speed = speed;
			RPM = rpm;
			Gear = gear;
			Throttle = throttle;
			Brake = brake;
			Steering = steering;
			TelemetrySource = telemetrySource;
		}
	}
}
