/*
 * Internal grouping of a ManifestazioneId, an optional GaraId and a SessioneId, visible only
 * inside this assembly.
 */
using System;

namespace LiveDataConnection
{
    internal class GruppoSignalR
    {
        public Guid ManifestazioneId { get; set; }
        public int? GaraId { get; set; }
        public string SessioneId { get; set; }
    }
}
