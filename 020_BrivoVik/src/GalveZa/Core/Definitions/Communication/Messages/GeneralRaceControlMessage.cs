/*
 * Carries a race control text with its receive session time and time of day for the message type
 * tagged "RC". MessageReceivedTime and SessionTime read and write the same field, so setting
 * either changes both, and only the first is written to JSON, as "mrt". Each constructor sets the
 * text and the receive time and may add the day time, the replay flag or both. Values that are not
 * passed stay at 0 or false.
 */
using System;
using System.Text.Json.Serialization;
using BrivoVik.Core.Definitions.Communication;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("RC")]
	public class GeneralRaceControlMessage : BaseTimingMessage, ISessionTimeMessage
	{
		/// <summary>
		/// Shared by MessageReceivedTime and SessionTime.
		/// </summary>
		protected double myMessageReceivedTime;
		protected double myMessageReceivedDayTime;
		protected string myMessageString;

		[JsonPropertyName("ms")]
		public string MessageString {
			get { return myMessageString; }
			set { myMessageString = value; }
		}

		[JsonPropertyName("dt")]
		public double DayTime {
			get { return myMessageReceivedDayTime; }
			set { myMessageReceivedDayTime = value; }
		}

		[JsonPropertyName("mrt")]
		public double MessageReceivedTime {
			get { return myMessageReceivedTime; }
			set { myMessageReceivedTime = value; }
		}

		/// <summary>
		/// Kept out of JSON because it repeats "mrt"; without the attribute the same value would be
		/// written twice.
		/// </summary>
		[JsonIgnore]
		public double SessionTime {
			get { return myMessageReceivedTime; }
			set { myMessageReceivedTime = value; }
		}

		/// <summary>
		/// Settable and false by default, unlike the fixed true in the other session-time messages
		/// here, so constructors without the flag produce messages that are not valid for replay
		/// time calculation.
		/// </summary>
		[JsonPropertyName("vfrtc")]
		public bool ValidForReplayTimeCalculation { get; set; }

		public GeneralRaceControlMessage() {}

		public GeneralRaceControlMessage(string aMessageString, double aMessageReceivedTime) {
			myMessageString = aMessageString;
			myMessageReceivedTime = aMessageReceivedTime;
		}

		public GeneralRaceControlMessage(string aMessageString, double aMessageReceivedTime, bool validForReplayTimeCalculation) {
			myMessageString = aMessageString;
			myMessageReceivedTime = aMessageReceivedTime;
			ValidForReplayTimeCalculation = validForReplayTimeCalculation;
		}

		public GeneralRaceControlMessage(string aMessageString, double aMessageReceivedTime, double aMessageReceivedDayTime) {
			myMessageString = aMessageString;
			myMessageReceivedTime = aMessageReceivedTime;
			myMessageReceivedDayTime = aMessageReceivedDayTime;
		}

		public GeneralRaceControlMessage(string aMessageString, double aMessageReceivedTime, double aMessageReceivedDayTime, bool validForReplayTimeCalculation) {
			myMessageString = aMessageString;
			myMessageReceivedTime = aMessageReceivedTime;
			myMessageReceivedDayTime = aMessageReceivedDayTime;
			ValidForReplayTimeCalculation = validForReplayTimeCalculation;
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new NotImplementedException();
		}

		public override string SerializeMessage() {
			throw new NotImplementedException();
		}
	}
}
