/*
 * Carries outing metadata through the IFileProperties contract. EventName, SessionName and
 * RunNumber have no setter and nothing here assigns them, so they stay null, null and 0;
 * OutingTime defaults to the local time at which the object is created.
 */
using System;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BrivoVik.WinFormsControls.IndycarTelemetryReader.FileWriter
{
    public class InMemoryFileProperties : IFileProperties
    {
        public string EventName { get; }
        public string SessionName { get; }
        public int RunNumber { get; }
        public string DriverName { get; set; }
        public string VenueName { get; set; }
        public string LongComment { get; set; }
        public string ShortComment { get; set; }
        public string CarId { get; set; }
        public int StartLapNumber { get; set; }
        public int SessionNumber { get; set; }
        public int OutingNumber { get; set; }
        public ulong LapsOffset { get; set; }
        public DateTime OutingTime { get; set; } = DateTime.Now;
    }
}
