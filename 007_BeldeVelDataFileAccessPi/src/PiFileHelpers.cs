/*
 * Provides shared low-level helpers for the .pi reader and writer: reading and writing UTF-16
 * strings, choosing a layout from a version byte, copying byte ranges and preparing data for
 * writing. GetReaderProperties supplies the offsets that PiConstantsHelpers uses, and because it
 * moves the stream position, callers seek before every read. The writer-side helpers turn an
 * IDataFile into sub-info blocks and lap items, while GetChannelDataEnumerable builds the lazy
 * enumerables that PiDataFile returns.
 */
using BeldeVel.Core;
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.DataFileAccess.Core.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace BeldeVel.DataFileAccess.Pi
{
    internal static class PiFileHelpers
    {
        /// <summary>
        /// Reads little-endian UInt16 units and appends each as a char until a zero unit, which is
        /// consumed but not included; the bytes 0x41 0x00 then 0x00 0x00 give "A". A stream that
        /// ends before a zero unit makes ReadUInt16 throw EndOfStreamException.
        /// </summary>
        public static string ReadString(BinaryReader aBReader)
        {
            ushort val;
            StringBuilder name = new StringBuilder();

            //read chars until the terminator condition is met
            do
            {
                val = aBReader.ReadUInt16();

                if (val != 0)
                {
                    name.Append(Convert.ToChar(val));
                }

            }
            while (val != 0);

            return name.ToString();
        }

        /// <summary>
        /// Uses the source file's own reader for a PiDataFile, or for a SubSetDataFile wrapping
        /// one, so the output keeps the source layout; any other file gets V10 properties.
        /// </summary>
        public static IPiReaderProperties GetReaderPropertiesForWriter(IDataFile file)
        {
            if (file is PiDataFile piFile)
            {
                return GetReaderProperties(piFile.Reader);
            }
            else if (file is SubSetDataFile subsetFile && subsetFile.OriginalFile is PiDataFile piFile2)
            {
                return GetReaderProperties(piFile2.Reader);
            }
            else //keeping with existing code
            {
                return new PiReaderV10Properties();
            }
        }

        /// <summary>
        /// Reading the one byte leaves the stream at position 21, so callers must seek before
        /// reading anything else.
        /// </summary>
        public static IPiReaderProperties GetReaderProperties(this BinaryReader reader)
        {
            // The byte that tells the version of R4 that the .pi file was created for
            // is located at byte 20
            reader.BaseStream.Seek(20, SeekOrigin.Begin);
            if (reader.ReadByte() == 53)  //Dec 53 =0x35 hex
            {                // R430 files
                return new PiReaderV12Properties();
            }
            else            // R440 and R450 files
            {
                return new PiReaderV10Properties();
            }
        }

        /// <summary>
        /// Unlike PiConstantsHelpers.WriteString, this writes no zero terminator, and null or empty
        /// input writes nothing.
        /// </summary>
        public static void WriteString(BinaryWriter writer, string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return;
            }
            foreach (char c in input.ToCharArray())
            {
                writer.Write(Convert.ToUInt16(c));
            }
        }

        /// <summary>
        /// This portion is to handle conversions for performance channel info data that is stored at path 1 in channel while writing the infomation to file
        /// Splits data pints from the given file into sizes allowed for a single PiChannelSubInfo;
        /// </summary>
        /// <param name="file">source file</param>
        /// <returns></returns>
        public static List<PiChannelSubInfo> GetSubInfosFromDataFile(IDataFile file, IPiReaderProperties piReaderProperties)
        {
            List<PiChannelSubInfo> infoList = new List<PiChannelSubInfo>();
            int channelIndex = 0;
            //extract data from original file
            foreach (IChannelProperties channelProp in file.ChannelProperties)
            {
                IEnumerable<double?> data = file.GetChannelData(channelProp.Name);
                if (data != null)
                {
                    List<double?> cachedDATA = data.ToList();
                    //Allowable channels per sub info
                    int sizeofChannelBlock = piReaderProperties.MAX_SUBINFO_LENGTH / 8;
                    // Example: 250 points at 100 per block give two full blocks and a 50-point
                    // remainder, starting at times 0, 100/f and 200/f.
                    int numberOfBlocks = cachedDATA.Count() / sizeofChannelBlock;
                    int pointInchannelBlockRemainder = cachedDATA.Count() % sizeofChannelBlock;
                    int channelBlockStartIndex = 0;
                    double timeSinceStart = 0;
                    for (int i = 0; i < numberOfBlocks; i++)
                    {
                        PiChannelSubInfo subInfo = new PiChannelSubInfo(channelIndex, channelProp.Frequency, uint.MaxValue, Convert.ToUInt32(sizeofChannelBlock), timeSinceStart);
                        subInfo.DataPoints = cachedDATA.GetRange(channelBlockStartIndex, sizeofChannelBlock);

                        infoList.Add(subInfo);
                        channelBlockStartIndex += sizeofChannelBlock;
                        // The block start time advances by the number of points covered divided by
                        // the channel frequency.
                        timeSinceStart += (double)sizeofChannelBlock / (double)channelProp.Frequency;
                        subInfo.OwningChannel = channelProp;
                    }

                    //Add the remainder block due to the channel size
                    if (pointInchannelBlockRemainder > 0)
                    {
                        PiChannelSubInfo subInfo = new PiChannelSubInfo(channelIndex, channelProp.Frequency, uint.MaxValue,
                            Convert.ToUInt32(pointInchannelBlockRemainder), timeSinceStart);
                        subInfo.DataPoints = cachedDATA.GetRange(channelBlockStartIndex, pointInchannelBlockRemainder);
                        infoList.Add(subInfo);
                        subInfo.OwningChannel = channelProp;
                    }
                }

                // The index advances for channels without data too, so it stays equal to the
                // channel's position in ChannelProperties.
                channelIndex++;
            }

            return infoList;
        }

        #region for redirecting the easy eyncless sequential reads.

        /// <summary>
        /// Copies length bytes, starting at startAddress in the source, to the writer's current
        /// position, writing straight to the underlying stream. For lengths above int.MaxValue each
        /// pass writes 100 × 21,474,836 + 47 = 2,147,483,647 bytes, followed by the remainder; for
        /// example, 5,000,000,000 bytes takes two passes (4,294,967,294 bytes) plus 705,032,706.
        /// </summary>
        public static void WriteBytesIntoFile(BinaryReader reader, BinaryWriter writer, long startAddress, long length)
        {
            reader.BaseStream.Seek(startAddress, SeekOrigin.Begin);
            if (length > int.MaxValue)
            {
                long numberOfIterations = length / Int32.MaxValue;
                long intermediateLength = length % Int32.MaxValue;
                int writeChunk = 21474836;
                int readChunk = 47;
                for (int i = 0; i < numberOfIterations; i++)
                {
                    for (int j = 0; j < 100; j++)
                    {
                        writer.BaseStream.Write(reader.ReadBytes(writeChunk), 0, writeChunk);
                    }
                    if (readChunk > 0)
                    {
                        writer.BaseStream.Write(reader.ReadBytes(readChunk), 0, readChunk);
                    }
                }
                if (intermediateLength > 0)
                {
                    writer.BaseStream.Write(reader.ReadBytes((int)intermediateLength), 0, (int)intermediateLength);
                }
            }
            else
            {
                // If the source ends early, ReadBytes returns fewer bytes and only those are
                // written.
                byte[] normalReadBytes = reader.ReadBytes((int)length);
                writer.BaseStream.Write(normalReadBytes, 0, normalReadBytes.Count());
            }
        }
        #endregion
        #region extract Info For Writer

        /// <summary>
        /// LapElapsedTimes holds cumulative lap end times, and each item gets its lap number,
        /// absolute start and length. Example: StartTime 10, StartLapNumber 3 and times 60, 125,
        /// 190 give laps 3, 4 and 5 starting at 10, 70 and 135 with lengths 60, 65 and 65. Fewer
        /// than two entries yield an empty list.
        /// </summary>
        public static List<PiLapTimeItem> GetListOfLapTimesFromFile(IDataFile file)
        {
            double startTime = file.StartTime;
            double accruedTime = 0;
            List<PiLapTimeItem> lapTimes = new List<PiLapTimeItem>();
            int startLapNumber = file.FileProperties.StartLapNumber;
            int startLap = startLapNumber;
            int endLap = startLapNumber + file.LapElapsedTimes.Count - 1;
            if (endLap > startLap)
            {
                for (int i = startLap; i <= endLap; i++)
                {
                    int index = i - startLapNumber;
                    lapTimes.Add(new PiLapTimeItem(i, accruedTime + startTime, file.LapElapsedTimes[index] - accruedTime));
                    accruedTime = file.LapElapsedTimes[index];
                }
            }

            return lapTimes;
        }

        public static string GetDefaultUnitForDimension(this eDimension dimensionType)
        {
            // Returns the unit of the first matching entry in the Pi unit table, or null when no
            // entry has that dimension.
            return UnitData.PiUnitData.FirstOrDefault(item => item.HHDimension == dimensionType)?.HHUnit;

        }


        #endregion

        /// <summary>
        /// A null start and duration are passed unchanged to PiChannelEnumerator; PiDataFile uses
        /// this for full-length reads.
        /// </summary>
        public static PiChannelDataEnumerable GetChannelDataEnumerable(PiChannelProperties normalChannel, PiDataFile dataFile,
            BinaryReader binaryReader, double? startTime, double? duration)
        {
            return new PiChannelDataEnumerable(new PiChannelEnumerator(dataFile, normalChannel, binaryReader, startTime, duration));
        }
    }
}
