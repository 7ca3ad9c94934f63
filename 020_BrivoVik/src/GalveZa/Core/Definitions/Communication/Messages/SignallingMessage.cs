/*
 * Timing message tagged "SG" that pairs a free-text signalling type with a pit light status.
 */
using BrivoVik.Core.Definitions.Enums;
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("SG")]
	public class SignallingMessage : BaseTimingMessage
	{
	    public override string SerializeMessage()
	    {
	        throw new NotImplementedException();
	    }

	    public override bool DeserializeMessage(string[] messageParams)
	    {
	        throw new NotImplementedException();
	    }

        #region PROPERTIES

        /// <summary>
        /// "st" here is SignallingType, while other message classes use "st" for other fields, so
        /// keys are read by class.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("st")]
        public String SignallingType { get; set; }

		[System.Text.Json.Serialization.JsonPropertyName("s")]
		public ePitLightStatus Status { get; set; }

		#endregion PROPERTIES

		#region CONSTRUCTOR

		public SignallingMessage()
			: base()
		{
		}

		/// <summary>
		/// Stores both values as given. With the parameterless constructor instead, SignallingType
		/// is null and Status is the enum's zero value.
		/// </summary>
		public SignallingMessage(String signallingType, ePitLightStatus status) 
		{
			SignallingType = signallingType;
			Status = status;
		}
		#endregion CONSTRUCTOR
    }
}
