/*
 * Carries a completed-lap event for a car: the lap count, the last lap time and the track status
 * at that moment.
 */
using System;
using BrivoVik.WinFormsControls.IndycarTelemetryReader.DataParsing;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.Models
{
	public class CompletedLapRecord : Record
	{
		public int CompletedLap { get; set; }

		public TimeSpan LastLapTime { get; set; }

		public eMultiLoopTrackStatus TrackStatus { get; set; }

		/// <summary>
		/// Stint and Lap are inherited from Record and are not set here.
		/// </summary>
		public CompletedLapRecord(string car, int completedLap, TimeSpan lastLapTime, eMultiLoopTrackStatus trackStatus)
		{
			CarNumber = car;
			CompletedLap = completedLap;
			LastLapTime = lastLapTime;
			TrackStatus = trackStatus;
		}
	}
}
