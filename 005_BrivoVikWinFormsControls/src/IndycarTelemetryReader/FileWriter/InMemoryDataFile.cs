/*
 * Implements IDataFile over lists filled by the caller, so telemetry built in code can be handed
 * to a data file writer. Channels go into InMemoryChannelProperties, and both the interface
 * lookups and GetChannelData search that list by name. Data is never sliced by lap or time, so
 * every query returns the whole series.
 */
using System.Collections.Generic;
using System.Linq;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter
{
	public class InMemoryDataFile : IDataFile
	{
		public InMemoryFileProperties InMemoryFileProperties { get; } = new InMemoryFileProperties();

		public IFileProperties FileProperties
		{
			get { return InMemoryFileProperties; }
		}

		public List<InMemoryChannelProperties> InMemoryChannelProperties { get; } = new List<InMemoryChannelProperties>();
		public List<IConstantProperties> ConstantProperties { get; } = new List<IConstantProperties>();

		/// <summary>
		/// A new list is built on every read, so adding to it changes nothing; add channels to
		/// InMemoryChannelProperties.
		/// </summary>
		public List<IChannelProperties> ChannelProperties
		{
			get { return InMemoryChannelProperties.Cast<IChannelProperties>().ToList(); }
		}

		public List<double> LapElapsedTimes { get; set; } = new List<double>();

		public IChannelProperties GetChannelProperties(string channelName)
		{
			// Returns null when no channel has that name, and the first match when names repeat.
			return ChannelProperties.FirstOrDefault(x => x.Name == channelName);
		}

		public double StartTime { get; set; }

		public bool Success { get; set; }

		public string Message { get; set; }

		public string FileName { get; set; }

		public double FileTimeLength { get; set; }

		public void Close()
		{
		}

		public IEnumerable<double?> GetChannelData(string channelName)
		{
			var result = InMemoryChannelProperties.FirstOrDefault(x => x.Name == channelName)?.Data;

			return result;
		}

		/// <summary>
		/// lapIndex is ignored; the full series is returned, or null when the name is not found.
		/// </summary>
		public IEnumerable<double?> GetChannelData(string channelName, int lapIndex)
		{
			var result = InMemoryChannelProperties.FirstOrDefault(x => x.Name == channelName)?.Data;

			return result;
		}

		/// <summary>
		/// startTime and duration are ignored, just as lapIndex is above.
		/// </summary>
		public IEnumerable<double?> GetChannelData(string channelName, double startTime, double duration)
		{
			var result = InMemoryChannelProperties.FirstOrDefault(x => x.Name == channelName)?.Data;

			return result;
		}

		/// <summary>
		/// Every lap index is reported as having data, consistent with GetChannelData returning the
		/// full series.
		/// </summary>
		public bool ContainsDataForLap(int index)
		{
			return true;
		}
	}
}
