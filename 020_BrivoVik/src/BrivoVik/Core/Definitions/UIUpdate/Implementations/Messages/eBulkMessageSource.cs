/*
 * Where a bulk message comes from; Undefined is zero, the value an unset field holds.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eBulkMessageSource
    {
        Undefined,
        BulkMessageFromHistoricalInitialization,
        DatabaseInitialization,
        FromMessageManager,
        System,
    }
}
