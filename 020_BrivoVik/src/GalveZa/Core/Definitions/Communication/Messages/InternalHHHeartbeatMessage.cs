/*
 * Defines a message type tagged "IH" that carries no data of its own beyond what the base class
 * holds.
 */
namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("IH")]
	public class InternalHHHeartbeatMessage : BaseTimingMessage
	{
		public InternalHHHeartbeatMessage() {}
		public override bool DeserializeMessage(string[] messageParams) {
			throw new System.NotImplementedException();
		}

		public override string SerializeMessage() {
			throw new System.NotImplementedException();
		}
	}
}
