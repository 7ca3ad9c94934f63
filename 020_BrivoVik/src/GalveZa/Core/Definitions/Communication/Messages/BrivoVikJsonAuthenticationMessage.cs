/*
 * Holds an initialization mode and a client version for the message type marked with the
 * TimingMessage attribute "$AU"; neither property has a JSON name of its own.
 */
using System;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("$AU")]
	public class BrivoVikJsonAuthenticationMessage : BaseTimingMessage
	{
		public eBrivoVikInitializationMode BrivoVikInitializationMode { get; set; }

		public override bool DeserializeMessage(string[] messageParams) {
			throw new NotImplementedException();
		}

		public override string SerializeMessage() {
			throw new NotImplementedException();
		}

		/// <summary>
		/// Starts at 1 on every new instance unless a caller assigns another value.
		/// </summary>
		public int ClientVersion { get; set; } = 1;
	}
}
