using BrivoVik.Core.Definitions.DataImport.Implementation;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.DataImport.Interfaces
{
    /// <summary>
    /// A file importer: it describes the files and options it asks for, for timed and race
    /// sessions, and imports the chosen files.
    /// </summary>
    public interface IDataImporter
    {
        object[] ProtocolImportDescriptionsTimedSession { get; }
        object[] ProtocolImportDescriptionsRaceSession { get; }
        DataImportResult StartDataImport(string[] aFilePaths, bool aStartNewSession, eSessionType aSessionType, bool aMergeSessions);
    }
}
