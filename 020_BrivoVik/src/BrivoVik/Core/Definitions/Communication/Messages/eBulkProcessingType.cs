namespace BrivoVik.Core.Definitions.Communication.Messages
{
    /// <summary>
    /// Start is 0, so an uninitialised field of this type reads as Start.
    /// </summary>
    public enum eBulkProcessingType {  Start, End,
        BeginIgnoreLapCrossingsFromStreamingIfAlreadySeen,
        StopIgnoreLapCrossingsFromStreamingIfAlreadySeen,
        Finish,
        StartProcessing,
        EndProcessing,
        Starting,
        NewSessionFound,
        BulkProcessingStarting,
        BulkProcessingComplete,
    }
}
