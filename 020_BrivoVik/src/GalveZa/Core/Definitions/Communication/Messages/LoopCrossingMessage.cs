/*
 * Carries one competitor's crossing of a timing loop for the message type tagged "LC": competitor
 * and loop numbers, the crossing time of day and session time, a start/finish flag and a track
 * status. Both crossing times are written by CustomDoubleConverter as bare numbers with at most
 * three decimals and a point separator; CustomNullableDoubleConverter does the same for double?
 * values. The track status is IgnoreUpdate by initializer and through the five-argument
 * constructor.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Enums;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("LC")]
	public class LoopCrossingMessage : BaseTimingMessage
	{
		public LoopCrossingMessage() {}

		public LoopCrossingMessage(string aCompetitorNumber, string aLoopNumber, double aTimelineCrossingTimeOfDay, double aTimeLineCrossingSessionTime, bool aIsStartFinish) : this(aCompetitorNumber, aLoopNumber, aTimelineCrossingTimeOfDay, aTimeLineCrossingSessionTime, aIsStartFinish, eTrackStatus.IgnoreUpdate) {}

		/// <summary>
		/// Overwrites the initializer's IgnoreUpdate with the trackStatus argument.
		/// </summary>
		public LoopCrossingMessage(string aCompetitorNumber, string aLoopNumber, double aTimelineCrossingTimeOfDay, double aTimeLineCrossingSessionTime, bool aIsStartFinish, eTrackStatus trackStatus) {
			CompetitorNumber = aCompetitorNumber;
			LoopNumber = aLoopNumber;
			CrossingTimeOfDay = aTimelineCrossingTimeOfDay;
			CrossingSessionTime = aTimeLineCrossingSessionTime;
			IsStartFinish = aIsStartFinish;
			TrackStatus = trackStatus;
		}
		
		[JsonPropertyName("cn")]
		public string CompetitorNumber { get; set; }
		
		[JsonPropertyName("ln")]
		public string LoopNumber { get; set; }
		
		/// <summary>
		/// Example: 45123.45678 is written as 45123.457 and 12.5 as 12.5; reading keeps the full
		/// value from the JSON.
		/// </summary>
		[JsonPropertyName("ctod")]
		[JsonConverter(typeof(CustomDoubleConverter))]
		public double CrossingTimeOfDay { get; set; }
		
		[JsonPropertyName("cst")]
		[JsonConverter(typeof(CustomDoubleConverter))]
		public double CrossingSessionTime { get; set; }
		
		[JsonPropertyName("isf")]
		public bool IsStartFinish { get; set; }
		[JsonPropertyName("ts")]
		public eTrackStatus TrackStatus { get; set; } = eTrackStatus.IgnoreUpdate;

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}
	}
	public class CustomDoubleConverter : JsonConverter<double>
	{
		public override double Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
		{
			// Returns the JSON number as it is; GetDouble throws when the current token is not a
			// number.
			return reader.GetDouble();
		}

		public override void Write(Utf8JsonWriter writer, double value, JsonSerializerOptions options)
		{
			// WriteRawValue emits the text unquoted. The "0.###" pattern rounds to three places
			// and drops trailing zeros, and the invariant culture keeps a point rather than a
			// comma, so 3.0 becomes 3 and 1.23456 becomes 1.235.
			writer.WriteRawValue(value.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture));
		}
	}
	
	public class CustomNullableDoubleConverter : JsonConverter<double?>
	{
		/// <summary>
		/// With false, the serializer writes and reads JSON null itself and never calls Read or
		/// Write for it, so value.Value in Write always holds a number.
		/// </summary>
		public override bool HandleNull => false;

		public override double? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
		{
			return reader.GetDouble();
		}

		public override void Write(Utf8JsonWriter writer, double? value, JsonSerializerOptions options)
		{
			writer.WriteRawValue(value.Value.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture));
		}
	}
}
