namespace VALRAVIA.Fmsg.Client
{
    /// <summary>
    /// SingleTimerMode fires once (connect retries), ContinuesTimerMode fires every period
    /// (heartbeats while connected).
    /// </summary>
    internal enum ProbeTimerModes
    {
        SingleTimerMode,
        ContinuesTimerMode
    }
}
