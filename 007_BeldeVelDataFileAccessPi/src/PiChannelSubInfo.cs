using System;
using System.Collections.Generic;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// Information about a sub sample of a channel
/// </summary>
internal class PiChannelSubInfo
{
   /// <summary>
   /// The time when the data of the sub sample end
   /// </summary>
   private double channelEndTime;

   /// <summary>
   /// The ChannelId
   /// </summary>
   private readonly int channelId;

   /// <summary>
   /// The data frequency in the channel
   /// </summary>
   private readonly int frequency;

   /// <summary>
   /// Absolute file offset. The enumerator adds the point offset to it as long.
   /// </summary>
   private uint dataAddress;
   /// <summary>
   /// The absolute file address where the data starts
   /// </summary>
   public uint DataStartAddress
   {
      get => dataAddress;
      set => dataAddress = value;
   }

   /// <summary>
   /// The length of data points in the file address
   /// </summary>
   private readonly uint dataLengthDataPoints;
   /// <summary>
   /// The length of the file address range
   /// </summary>
   public uint DataLength => dataLengthDataPoints;

   /// <summary>
   /// The time when the sample in sub file starts
   /// </summary>
   private readonly double dataStartTime;
   /// <summary>
   /// The time when the sample of the fuile section starts
   /// </summary>
   public double DataStartTime => dataStartTime;

   /// <summary>
   /// The time when the data end
   /// </summary>
   public double DataEndTime => channelEndTime;

   private IEnumerable<double?> dataList;
   public IEnumerable<double?> DataPoints { get => dataList; set => dataList = value; }

   private int dataIndex;
   public int Index { get => dataIndex; set => dataIndex = value; }

   private IChannelProperties dataOwningChannel;
   public IChannelProperties OwningChannel { get => dataOwningChannel; set => dataOwningChannel = value; }
   
   /// <summary>
   /// Constructor for containing file information for one data point
   /// </summary>
   public PiChannelSubInfo(int channelId,
                           int frequency,
                           uint dataStartAddress,
                           uint dataLength,
                           double dataStartTime)
   {
      this.channelId = channelId;
      this.frequency = frequency;
      DataStartAddress = dataStartAddress;
      dataLengthDataPoints = dataLength;
      
      this.dataStartTime = dataStartTime;
      // Must stay after the assignments above, since it reads DataLength, Frequency and
      // DataStartTime. 250 points at 100 Hz give start + 2.5 s.
      channelEndTime = DataStartTime + Convert.ToDouble(DataLength) / Frequency;
   }

   /// <summary>
   /// Gets the channel id
   /// </summary>
   public int ChannelId => channelId;

   /// <summary>
   /// Gets the frequency of the data within the channel
   /// </summary>
   public int Frequency => frequency;
}
