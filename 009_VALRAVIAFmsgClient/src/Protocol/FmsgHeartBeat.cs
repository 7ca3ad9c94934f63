using System;

namespace VALRAVIA.Fmsg.Protocol
{
    /// <summary>
    /// The probe the client sends while connected; the other end sends it back unchanged.
    /// RequestedAtTick (Environment.TickCount at the request) doubles as the heartbeat id.
    /// The payload is the id as 4 bytes, big-endian.
    /// </summary>
    public class FmsgHeartBeat
    {
        public int RequestedAtTick { get; set; }

        public FmsgMessage ToFmsgMessage()
        {
            var payload = BitConverter.GetBytes(RequestedAtTick);
            if (BitConverter.IsLittleEndian)
            {
                Array.Reverse(payload);
            }
            return new FmsgMessage(typeof(FmsgHeartBeat).FullName, payload);
        }

        public static FmsgHeartBeat From(FmsgMessage message)
        {
            var payload = (byte[])message.Payload.Clone();
            if (BitConverter.IsLittleEndian)
            {
                Array.Reverse(payload);
            }
            return new FmsgHeartBeat { RequestedAtTick = BitConverter.ToInt32(payload, 0) };
        }
    }
}
