namespace BrivoVik.Core.Definitions.Communication.Messages
{
    /// <summary>
    /// Start is 0, so an uninitialised field of this type reads as Start.
    /// </summary>
    public enum eBulkProcessingType {  Start, End,
        BeginIgnoreLapCrossingsFromStreamingIfAlreadySeen,
        StopIgnoreLapCrossingsFromStreamingIfAlreadySeen,
        // The bulk markers as the feeds and the replay server send them (Swiss Timing's closing
        // marker is NewSessionFound) and as DataDistribution reads them.
        Starting = Start,
        StartProcessing = Start,
        BulkProcessingStarting = Start,
        Finish = End,
        EndProcessing = End,
        NewSessionFound = End,
        BulkProcessingComplete = End,
    }
}
