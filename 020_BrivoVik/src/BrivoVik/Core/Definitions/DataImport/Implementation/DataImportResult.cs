/*
 * Carries an import's outcome: a success flag, the produced BaseTimingMessage list and the
 * information entries. The parameterless constructor leaves both lists null, and the other stores
 * the given list references without copying them.
 */
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.DataImport.Implementation;

public class DataImportResult
{
    public bool IsSuccessful { get; set; }

    public List<BaseTimingMessage> TimingMessages { get; set; }

    public List<DataImportInformationElement> ImportInformation { get; set; }

    public DataImportResult() { }

    public DataImportResult(bool anIsSuccessful, List<BaseTimingMessage> aMessages, List<DataImportInformationElement> anInfo)
    {
        IsSuccessful = anIsSuccessful;
        TimingMessages = aMessages;
        ImportInformation = anInfo;
    }
}
