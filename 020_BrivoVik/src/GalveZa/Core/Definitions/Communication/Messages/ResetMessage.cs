/*
 * Defines a message type tagged "$RE" that has no data of its own and only a parameterless
 * constructor.
 */
using System;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("$RE")]
	public class ResetMessage : BaseTimingMessage
	{
		public ResetMessage() { }

		public override string SerializeMessage() {
			throw new NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams) {
			throw new NotImplementedException();
		}
	}
}
