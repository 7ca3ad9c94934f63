using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.Core.NETStandard.Helpers;

namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// Enumeartor for all channel data samples of a single channel
/// </summary>
internal partial class PiChannelEnumerator : IEnumerator<double?>
{
   private readonly PiDataFile df;
   private readonly PiChannelProperties format;
   private readonly int subInfoCount;
   private readonly BinaryReader fileReader;
   private readonly double startTime;
   private readonly double durationToRead;
   /// <summary>
   /// These fields are copied from the channel properties once, in the constructor, so later
   /// changes to the properties are not seen by this enumerator.
   /// </summary>
   private eChannelDataType channelDataType;
   private int sizeofDataPoint;
   private double fileOffset;
   private double fileScalingFactor;
   private int frequency;
   /// <summary>
   /// This stays -1 when the window overflows. MoveNext then returns false before the position is
   /// ever used.
   /// </summary>
   private int currentGlobalDataPointPosition = -1;
   private readonly int initialDataSamplePosition;
   private readonly int lastDataSampleToRead;
   private readonly bool noDataToRead;
   private int startGlobalDataPointPosition;
   private int totalDataPointsToRead;
   private int dataSampleCount;
   /// <summary>
   /// Cache of values already read, indexed by position minus initialDataSamplePosition. Null marks
   /// a slot that was never read or lies outside the block.
   /// </summary>
   private List<double?> previousData = new List<double?>();

   /// <summary>
   /// Constructor for a channel data enumerator
   /// </summary>
   /// <param name="dataFile"></param>
   /// <param name="channelProperties"></param>
   /// <param name="binaryReader"></param>
   /// <param name="startTime"></param>
   /// <param name="durationToRead"></param>
   public PiChannelEnumerator(PiDataFile dataFile,
                              PiChannelProperties channelProperties,
                              BinaryReader binaryReader,
                              double? startTime,
                              double? durationToRead)
   {
      df = dataFile;
      format = channelProperties;
      SetChannelPropertiesValues(format);
      fileReader = binaryReader;
      subInfoCount = format.SubInfos.Count;
      // Sample positions are int, so a start past int.MaxValue samples disables reading. At 1000
      // Hz that is anything beyond about 2147483 s.
      if (startTime != null)
      {
         this.startTime = (double)startTime;
         if ((this.startTime * frequency) > int.MaxValue)
         {
            noDataToRead = true;
         }
      }

      if (durationToRead != null)
      {
         this.durationToRead = (double)durationToRead;
         if ((this.durationToRead * frequency) > int.MaxValue ||
             ((this.startTime + this.durationToRead) * frequency) > int.MaxValue)
         {
            noDataToRead = true;
         }
      }
      else
      {
         // Without a duration the window runs for the whole file length from startTime. The clamp
         // below cuts off whatever lies past the data.
         this.durationToRead = df.FileTimeLength;
      }

      if (!noDataToRead)
      {
         // Both ends are clamped to 0..dataSampleCount, so a window partly or fully outside the
         // data yields fewer samples or none.
         startGlobalDataPointPosition = Math.Clamp(SampleCountHelpers.GetSampleCountBeforeTime(frequency, this.startTime), 0, dataSampleCount);
         lastDataSampleToRead = Math.Clamp(SampleCountHelpers.GetSampleCountBeforeTime(frequency, this.startTime + this.durationToRead), 0, dataSampleCount);
         totalDataPointsToRead = lastDataSampleToRead - startGlobalDataPointPosition;
         // Starts one before the first sample, because MoveNext increments before the position is
         // used.
         currentGlobalDataPointPosition = startGlobalDataPointPosition - 1;
         // This is also the base for cache slots and the target of Reset.
         initialDataSamplePosition = currentGlobalDataPointPosition;
         previousData = new List<double?>(totalDataPointsToRead);
      }
      else
      {
         previousData = new List<double?>();
      }
   }

   private void SetChannelPropertiesValues(PiChannelProperties properties)
   {
      channelDataType = properties.DataType;
      sizeofDataPoint = properties.LengthOfDataPoint;
      fileOffset = properties.Offset;
      fileScalingFactor = properties.ScalingFactor;
      frequency = properties.Frequency;
      dataSampleCount = properties.SampleCountCalculated;
   }

   /// <summary>
   /// Reading Current may seek and read the stream unless the value is cached, so it moves the
   /// reader's position.
   /// </summary>
   public double? Current => GetCurrent();

   object IEnumerator.Current => GetCurrent();

   /// <summary>
   /// Gets the current data sample
   /// </summary>
   /// <returns></returns>
   private double? GetCurrent()
   {
      // Measured from the position before the first sample, so the first sample uses slot 1. A
      // start of 250 gives an initial position of 249 and slot 1.
      int previousDataPosition = currentGlobalDataPointPosition - initialDataSamplePosition;
      if (previousData.Count > previousDataPosition)
      {
         return previousData[previousDataPosition];
      }

      // When neither part is known, one more search runs. If that also fails, NaN is returned and
      // nothing is cached.
      int? subIndex = SubIndex.GetSubInfoIndex();
      if (subIndex == null)
      {
         //get the index of the data point inside the sub information
         subIndex = SubIndex.GetGlobalDataPointIndex();
         if (subIndex == null)
         {
            //search the sub info which contains the current data point
            SubIndex = GetDataSubInfoIndex(currentGlobalDataPointPosition);
            if (SubIndex.GetSubInfoIndex() == null || SubIndex.GetGlobalDataPointIndex() == null)
            {
               return double.NaN;
            }
         }
      }

      var info = format.SubInfos[SubIndex.GetSubInfoIndex().Value];
      double? dataPoint = null;

      // The seek below is relative to this position, so no seek happens when the previous read
      // ended right before this sample.
      long originalPosition = fileReader.BaseStream.Position;

      //calcualte the position of the new data sample
      long addressOfSample = info.DataStartAddress + SubIndex.GetGlobalDataPointIndex().Value * sizeofDataPoint;
      // Only reads inside the block. Past its end the value stays null, and that null is cached.
      if (addressOfSample < info.DataStartAddress + (long)info.DataLength * sizeofDataPoint)
      {
         //seek to the new data sample if it wasn't the next one
         long seekOffset = addressOfSample - originalPosition;
         if (seekOffset != 0)
         {
            fileReader.BaseStream.Seek(seekOffset, SeekOrigin.Current);
         }

         switch (channelDataType)
         {
            case eChannelDataType.type_si8:
               dataPoint = Convert.ToDouble(fileReader.ReadSByte());
               break;
            case eChannelDataType.type_ui8:
               dataPoint = Convert.ToDouble(fileReader.ReadByte());
               break;
            case eChannelDataType.type_si16:
               dataPoint = Convert.ToDouble(fileReader.ReadInt16());
               break;
            case eChannelDataType.type_ui16:
               dataPoint = Convert.ToDouble(fileReader.ReadUInt16());
               break;
            case eChannelDataType.type_si32:
               dataPoint = Convert.ToDouble(fileReader.ReadInt32());
               break;
            case eChannelDataType.type_ui32:
               dataPoint = Convert.ToDouble(fileReader.ReadUInt32());
               break;
            case eChannelDataType.type_f32:
               dataPoint = Convert.ToDouble(fileReader.ReadSingle());
               break;
            case eChannelDataType.type_f64:
               dataPoint = fileReader.ReadDouble();
               break;
         }

         //calculate the gain and offset of the data point
         if (fileScalingFactor != 0)
         {
            // The stored value is (raw - offset) / gain: raw 1200, offset 200 and gain 10 give
            // 100. A gain of 0 keeps the raw value.
            dataPoint = (dataPoint - fileOffset) / fileScalingFactor;
         }
      }

      // Pads with nulls so the slot exists. Samples reached out of order leave null gaps.
      while (previousData.Count <= previousDataPosition)
      {
         previousData.Add(null);
      }

      //remember each channel point if that one already has been accessed
      previousData[previousDataPosition] = dataPoint;

      return dataPoint;
   }

   /// <summary>
   /// Dispose the enumerator
   /// </summary>
   public void Dispose()
   {
   }

   /// <summary>
   /// Get the next data point
   /// </summary>
   public bool MoveNext()
   {
      // When the window overflowed int, this always returns false.
      if (noDataToRead)
      {
         return false;
      }

      currentGlobalDataPointPosition += 1;

      // lastDataSampleToRead is exclusive.
      if (currentGlobalDataPointPosition >= lastDataSampleToRead)
      {
         return false;
      }

      //get index of the info which starts the current data point
      SubIndex = GetDataSubInfoIndex(currentGlobalDataPointPosition);
      return true;
   }

   /// <summary>
   /// Get the index of the sub info and of the sub data point
   /// </summary>
   /// <param name="globalDataPointIndex"></param>
   private DataPointLocation GetDataSubInfoIndex(int globalDataPointIndex)
   {
      // Divides as double to keep fractions: file start 10 s, index 250 and 100 Hz give 12.5 s.
      double timeToSearch = df.StartTime + (globalDataPointIndex / (double)frequency);

      var subIndex = SubIndex.GetSubInfoIndex();
      if (subIndex == null)
      {
         if (SubIndex.GetGlobalDataPointIndex() == null)
         {
            return GetDataSubInfoIndexSearch(timeToSearch);
         }
      }

      //test if the next element is suitable for the requested data point
      if (subIndex < subInfoCount - 1)
      {
         // Blocks are switched only when the next block has started by the searched time.
         var nextInfo = format.SubInfos[subIndex.Value + 1];
         if (nextInfo.DataStartTime <= timeToSearch)
         {
            return GetDataSubInfoIndexSearch(timeToSearch);
         }
      }

      // Stepping by one assumes the stored location belongs to the previous sample, which holds
      // while MoveNext advances one sample at a time.
      var dataPointIndex = SubIndex.GetGlobalDataPointIndex();
      return new DataPointLocation(subIndex, dataPointIndex == null ? null : dataPointIndex + 1);
   }

   /// <summary>
   /// Search the sub data which starts the data point
   /// </summary>
   private DataPointLocation GetDataSubInfoIndexSearch(double timeToSearch)
   {
      // Takes the last block in list order that starts at or before the time. This is the
      // containing block when SubInfos is sorted by start time. A time before every block yields
      // an empty location.
      var infoSearched = format.SubInfos.Where(info => info.DataStartTime <= timeToSearch).LastOrDefault();
      if (infoSearched == null)
      {
         return new DataPointLocation(null, null);
      }

      //calculate the position of the data point based on its time position
      int dataPointIndex = (int)Math.Round((timeToSearch - infoSearched.DataStartTime) * frequency);

      // The point index is the rounded offset from the block start: a block starting at 12.0 s,
      // time 12.5 s and 100 Hz give 50.
      return new DataPointLocation(format.SubInfos.IndexOf(infoSearched), dataPointIndex);
   }

   /// <summary>
   /// Reset the enumerator to its initial position
   /// </summary>
   public void Reset()
   {
      // The cache is kept, so samples read again come from previousData.
      currentGlobalDataPointPosition = initialDataSamplePosition;
      SubIndex = new DataPointLocation(null, null);
   }

   /// <summary>
   /// Location of the current sample. Both parts null means not located yet, which forces a full
   /// search.
   /// </summary>
   private DataPointLocation SubIndex = new DataPointLocation(null, null);

   /// <summary>
   /// Position of a data point inside the sub infos of the channel
   /// </summary>
   private partial struct DataPointLocation
   {
      private readonly int? subInfoIndex;
      private readonly int? globalDataPointIndex;

      public DataPointLocation(int? subInfoIndex, int? globalDataPointIndex)
      {
         this.subInfoIndex = subInfoIndex;
         this.globalDataPointIndex = globalDataPointIndex;
      }
   }
}
