/*
 * An IFmsgClientConnectionEvent with no data; its type alone selects the loop's handler.
 */
namespace VALRAVIA.Fmsg.Client.InternalEvents
{
    internal class StopThreadRequestEvent : IFmsgClientConnectionEvent
    {
    }
}
