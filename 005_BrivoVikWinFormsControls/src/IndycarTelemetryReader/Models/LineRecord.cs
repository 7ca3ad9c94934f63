/*
 * Records a car's crossing of the start/finish line with its crossing type, track status and
 * elapsed time.
 */
using System;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public class LineRecord : Record
	{
		public eMultiLoopTrackStatus TrackStatus { get; set; }

		public string StartFinishType { get; set; }

		public TimeSpan ElapsedCrossingTime { get; set; }

		/// <summary>
		/// Only the car number and the crossing details are set; Stint and Lap stay at zero until
		/// assigned.
		/// </summary>
		public LineRecord(string car, string startFinishType, eMultiLoopTrackStatus trackStatus,
			TimeSpan elapsedCrossingTime)
		{
			CarNumber = car;
			StartFinishType = startFinishType;
			TrackStatus = trackStatus;
			ElapsedCrossingTime = elapsedCrossingTime;
		}
	}
}
