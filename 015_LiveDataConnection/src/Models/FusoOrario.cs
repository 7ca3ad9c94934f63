/*
 * Time zone description with nullable UtcOffsetBase and UtcOffsetReale offsets and a nullable
 * daylight-saving support flag.
 */
using System;

namespace LiveDataConnection.Models
{
    public class FusoOrario
    {
        public string? Descrizione { get; set; }
        public TimeSpan? UtcOffsetBase { get; set; }
        public TimeSpan? UtcOffsetReale { get; set; }
        public bool? SalvataggioConOraLegaleSupportato { get; set; }
    }
}
