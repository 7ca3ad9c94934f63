/*
 * Holds one channel's metadata and its full sample series in memory, so a data file writer can
 * read a channel that was built from telemetry records and never loaded from disk.
 */
using System.Collections.Generic;
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter
{
	public class InMemoryChannelProperties : IChannelProperties
	{
		public string Name { get; set; }

		public eChannelDataType DataType { get; set; }

		public int Frequency { get; set; }

		public int SampleCount { get; set; }

		public List<double?> Data { get; } = new List<double?>();

		public eDimension Dimension { get; set; }

		public string Unit { get; set; }

		/// <summary>
		/// This returns true whether or not Data holds any samples.
		/// </summary>
		public bool HasData()
		{
			return true;
		}
	}
}
