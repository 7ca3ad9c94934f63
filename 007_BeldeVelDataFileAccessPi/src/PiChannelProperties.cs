using System;
using System.Collections.Generic;
using System.Linq;
using BeldeVel.DataFileAccess.Core;
using BeldeVel.DataFileAccess.Core.Interfaces;
using BeldeVel.Core.Units;

namespace BeldeVel.DataFileAccess.Pi;

/// <summary>
/// Contains information about one channel in a PI Data file
/// </summary>
internal class PiChannelProperties : IPiChannel, IChannelProperties
{
   /// <summary>
   /// Set only by SetFrequency, and stays 0 until it runs. The enumerator divides by this value.
   /// </summary>
   private int frequency;
   /// <summary>
   /// Offset, ScalingFactor, Dimension and Unit all read from this mapping. The enumerator divides
   /// by the gain only when it is non-zero.
   /// </summary>
   private PiUnitMapping informationMapping;
   
   /// <summary>
   /// Constructor for the channel information
   /// </summary>
   public PiChannelProperties(int channelId,
                              string channelName,
                              eDataFormat dataType,
                              PiUnitMapping mapping)
   {
      ChannelNumber = channelId;
      Name = channelName;
      // An unsupported file format throws NotSupportedException here, so no properties object
      // exists for it.
      DataType = GetDataTypeFromPiDataType(dataType);
      informationMapping = mapping;
   }

   /// <summary>
   /// Maps each file format one to one onto a channel data type. Anything else throws.
   /// </summary>
   public static eChannelDataType GetDataTypeFromPiDataType(eDataFormat dataType)
   {
      switch (dataType)
      {
         case eDataFormat.SByte:
            return eChannelDataType.type_si8;
         case eDataFormat.Byte:
            return eChannelDataType.type_ui8;
         case eDataFormat.Int16:
            return eChannelDataType.type_si16;
         case eDataFormat.UInt16:
            return eChannelDataType.type_ui16;
         case eDataFormat.Int32:
            return eChannelDataType.type_si32;
         case eDataFormat.UInt32:
            return eChannelDataType.type_ui32;
         case eDataFormat.Single:
            return eChannelDataType.type_f32;
         case eDataFormat.Double:
            return eChannelDataType.type_f64;
         default:
            throw new NotSupportedException($"The data type {dataType} is not supported!");
      }
   }

   /// <summary>
   /// Gets or sets the channel id for reference in the file
   /// </summary>
   public int ChannelNumber { get; set; }

   /// <summary>
   /// Gets or sets the channel name as it is stated in the file
   /// </summary>
   public string Name { get; set; }

   /// <summary>
   /// Gets or sets the type of data represented by the channel
   /// </summary>
   public eChannelDataType DataType { get; set; }

   /// <summary>
   /// Sets the frequency of the channel
   /// </summary>
   internal void SetFrequency()
   {
      // Takes the frequency of the first sub info only. SubInfos must be filled first, since First
      // throws on an empty list.
      frequency = SubInfos.First().Frequency;
   }

   /// <summary>
   /// Gets the frequency
   /// </summary>
   public int Frequency => frequency;

   /// <summary>
   /// Gets the amound of data points inside the channel
   /// The value is read from the xml file!
   /// </summary>
   public int SampleCount { get; set; }

   /// <summary>
   /// Gets the amound of data points inside the channel using the sub infos
   /// </summary>
   public int SampleCountCalculated => Convert.ToInt32(SubInfos.Sum(sub => sub.DataLength)); 

   /// <summary>
   /// Gets the offset of the channel data points
   /// </summary>
   public double Offset => informationMapping.Offset;

   /// <summary>
   /// Gets the scaling factor of the channel data points
   /// </summary>
   public double ScalingFactor => informationMapping.Gain;

   /// <summary>
   /// Gets the length of the data point in bytes stored in the binary PI data file
   /// </summary>
   public int LengthOfDataPoint
   {
      // These byte widths must match the BinaryReader reads in PiChannelEnumerator, which steps
      // through the file by this size.
      get
      {
         switch (DataType)
         {
            case eChannelDataType.type_si8:
               return 1;
            case eChannelDataType.type_ui8:
               return 1;
            case eChannelDataType.type_si16:
               return 2;
            case eChannelDataType.type_ui16:
               return 2;
            case eChannelDataType.type_si32:
               return 4;
            case eChannelDataType.type_ui32:
               return 4;
            case eChannelDataType.type_f32:
               return 4;
            case eChannelDataType.type_f64:
               return 8;
            default:
               throw new NotSupportedException($"The data type {DataType} is currently not supported!");
         }
      }
   }

   /// <summary>
   /// Gets the dimension of the channel
   /// </summary>
   /// <value>The dimension.</value>
   public eDimension Dimension => informationMapping.HHDimension;

   /// <summary>
   /// Gets the unit symbol of the channel
   /// </summary>
   /// <value>The unit.</value>
   public string Unit => informationMapping.HHUnit;

   /// <summary>
   /// A list of data point sub informations
   /// </summary>
   public List<PiChannelSubInfo> SubInfos { get; } = new();

   /// <summary>
   /// If the channel contains any data points
   /// </summary>
   /// <returns>If data points are present</returns>
   public bool HasData() => SampleCount > 0;
}
