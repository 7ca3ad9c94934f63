/*
 * Carries an arbitrary text line and an optional socket ID for the message type tagged "$RT".
 * SerializeMessage turns it into a semicolon-separated line that begins with that same tag.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("$RT")]
	public class RawTextMessage : BaseTimingMessage
	{
		protected string myMessageString;

		[JsonPropertyName("ms")]
		public string MessageString
        {
			get { return myMessageString; }
			set { myMessageString = value; }
		}

		/// <summary>
		/// Starts as an empty string, so constructors without a socket ID never leave it null.
		/// </summary>
		private string _socketId = "";
		[JsonPropertyName("sid")]
		public string SocketId {
			get => _socketId;
			set => _socketId = value;
		}

		public RawTextMessage() {
		}

		public RawTextMessage(string aMessageString) {
			myMessageString = aMessageString;
		}

		public RawTextMessage(DateTime aMessageTime, string aMessageString) : base(aMessageTime) {
			myMessageString = aMessageString;
		}

		public RawTextMessage(DateTime aMessageTime, string aMessageString, string socketId) : base(aMessageTime)
		{
			myMessageString = aMessageString;
			_socketId = socketId;
		}

		public override string SerializeMessage() {
			// Produces "$RT;" followed by the message time in invariant culture, a semicolon, the
			// text and CR LF. The socket ID is not included, and the text goes out unchanged, so a
			// semicolon or line break in it stays as it is.
			return String.Format("$RT;{0};{1}\r\n", MessageTime.ToString(System.Globalization.CultureInfo.InvariantCulture), myMessageString);
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new NotImplementedException();
		}
	}
}
