namespace VALRAVIA.Fmsg.Protocol
{
    /// <summary>
    /// One frame on the wire: PayloadType names what Payload holds (the full name of the encoded
    /// class). Instances are compared by reference, so a sent message can be matched to its send.
    /// </summary>
    public class FmsgMessage
    {
        public FmsgMessage(string payloadType, byte[] payload)
        {
            PayloadType = payloadType;
            Payload = payload;
        }

        public string PayloadType { get; }

        public byte[] Payload { get; }
    }
}
