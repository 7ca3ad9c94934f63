/*
 * Represents one opened .pi file behind IDataFile. It holds the reader, the header properties, a
 * name-keyed channel map, constants and lap times, all exposed as mutable collections and setters.
 * Channel data is produced lazily, through PiChannelEnumerator for plain channels or through the
 * channel's own GetData for pcode channels, and both read from the shared reader. The time-window
 * overload caches each result per channel for an exact start and duration, so repeated requests
 * get the same enumerable back. A second constructor creates a failed instance that carries only a
 * message.
 */
using BeldeVel.Core;
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.DataFileAccess.Core.Interfaces;
using BeldeVel.DataFileAccess.Pi.Pcode;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BeldeVel.DataFileAccess.Pi
{
    internal class PiDataFile : IDataFile
    {
        private BinaryReader reader;
        private PiFileProperties fileProperties = new PiFileProperties();
        private Dictionary<string, IPiChannel> channelProperties = new Dictionary<string, IPiChannel>();
        public PiDataFile(BinaryReader reader)
        {
            this.reader = reader;
        }
        /// <summary>
        /// These defaults stay true and empty unless the message constructor overrides them.
        /// </summary>
        private readonly bool success = true;
        private readonly string message = String.Empty;

        /// <summary>
        /// Holds the cumulative elapsed time at the end of each lap; GetListOfLapTimesFromFile
        /// subtracts consecutive entries to get lap lengths.
        /// </summary>
        private List<double> _LapElapsedTimes;


        private List<IConstantProperties> constantProperties = new List<IConstantProperties>();
        private Dictionary<string, List<ChannelDataCacheItem>> dataCache = new Dictionary<string, List<ChannelDataCacheItem>>();


        /// <summary>
        /// This is the failure constructor: Success becomes false and the reader stays null.
        /// </summary>
        public PiDataFile(string message)
        {
            this.message = message;
            this.success = false;
        }

        public BinaryReader Reader
        {
            get { return reader; }
        }


        public IFileProperties FileProperties
        {
            get { return fileProperties; }
        }

        public PiFileProperties PiFileProperties
        {
            get { return fileProperties; }
        }


        public List<IChannelProperties> ChannelProperties
        {
            // A new list is built on every access, in dictionary enumeration order.
            get { return channelProperties.Values.Cast<IChannelProperties>().ToList(); }
        }

        public Dictionary<string, IPiChannel> PiChannelProperties
        {
            get { return channelProperties; }
        }



        public List<double> LapElapsedTimes
        {
            get { return _LapElapsedTimes; }
            set { _LapElapsedTimes = value; }
        }


        /// <summary>
        /// Returns true when index is below the number of lap entries, so with three laps the
        /// indexes 0 to 2 qualify.
        /// </summary>
        public bool ContainsDataForLap(int index)
        {
            return LapElapsedTimes.Count > index;
        }



        private double startTime;

        public double StartTime
        {
            get { return startTime; }
            set { startTime = value; }
        }

        private double endTime;
        public double EndTime
        {
            get { return endTime; }
            set { endTime = value; }
        }

        public double FileTimeLength { get { return EndTime - StartTime; } }

        public bool Success
        {
            get { return success; }
        }

        public string Message
        {
            get { return message; }
        }


        public List<IConstantProperties> ConstantProperties
        {
            get { return constantProperties; }
        }

        private string fileName;
        public string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }


        public void Close()
        {
            reader.Close();
        }

        /// <summary>
        /// Reads the full length with no caching: plain channels get a null start and duration, and
        /// pcode channels get the span 0 to FileTimeLength. An unknown name returns null, and any
        /// other channel type throws.
        /// </summary>
        public IEnumerable<double?> GetChannelData(string channelName)
        {
            IChannelProperties channelProperties = GetChannelProperties(channelName);
            if (channelProperties == null)
            {
                return null;
            }
            else if (channelProperties is PiChannelProperties normalChannel)
            {
                return PiFileHelpers.GetChannelDataEnumerable(normalChannel, this, reader, null, null);
            }
            else if (channelProperties is PiPcodeChannelProperties pcodeChannel)
            {
                return pcodeChannel.GetData(this, reader, 0, FileTimeLength);
            }
            else
            {
                throw new Exception("Unknown channel type!!");
            }
        }


        //Data extractions
        public IEnumerable<double?> GetChannelData(string channelName, int lapIndex)
        {
            // Passes this class's GetChannelData as a delegate, so DataFileHelpers can read the
            // lap's data through it using LapElapsedTimes and FileTimeLength.
            return DataFileHelpers.GetChannelData(channelName, lapIndex, LapElapsedTimes, GetChannelData, FileTimeLength);
        }

        /// <summary>
        /// Cache hits need exactly equal doubles, so a request at 0.1 + 0.2 misses an entry stored
        /// at 0.3.
        /// </summary>
        public IEnumerable<double?> GetChannelData(string channelName, double startTime, double duration)
        {
            bool hasCachedData = false;
            if (dataCache.TryGetValue(channelName, out List<ChannelDataCacheItem> cachedItems))
            {
                hasCachedData = true;
                ChannelDataCacheItem requestedItem = cachedItems.FirstOrDefault(item =>
                item.StartTime == startTime && item.Duration == duration);

                if (requestedItem != null)
                {
                    // On a hit an enumerator is taken, reset when it is a PiChannelEnumerator, and
                    // disposed by the using block before the cached enumerable is returned.
                    using (IEnumerator<double?> enumerator = requestedItem.Data.GetEnumerator())
                    {
                        if (enumerator is PiChannelEnumerator)
                        {
                            enumerator.Reset();
                        }
                        return requestedItem.Data;
                    }
                }
            }

            if (!hasCachedData)
            {
                // The per-channel list is created before the name is checked, so an unknown name
                // leaves an empty list behind and nothing is cached for it.
                dataCache[channelName] = new List<ChannelDataCacheItem>();
            }

            IChannelProperties channelProperties = GetChannelProperties(channelName);
            if (channelProperties == null)
            {
                return null;
            }

            IEnumerable<double?> returnedData;
            if (channelProperties is PiChannelProperties normalChannel)
            {
                // A new enumerable is built for each uncached window and stored below.
                returnedData = new PiChannelDataEnumerable(new PiChannelEnumerator(this, normalChannel, reader, startTime, duration));
            }
            else if (channelProperties is PiPcodeChannelProperties pcodeChannel)
            {
                returnedData = pcodeChannel.GetData(this, reader, startTime, duration);
            }
            else
            {
                throw new Exception("Unknown channel type!!");
            }

            //Cache the data for this channel using the conditions supplied.
            dataCache[channelName].Add(new ChannelDataCacheItem(startTime, duration, returnedData));
            return returnedData;
        }

        /// <summary>
        /// Returns null for an unknown name; a null name makes Dictionary.TryGetValue throw
        /// ArgumentNullException.
        /// </summary>
        public IChannelProperties GetChannelProperties(string channelName)
        {
            if (channelProperties.TryGetValue(channelName, out IPiChannel iPiChannel))
            {
                return iPiChannel;
            }

            return null;
        }
    }
}
