/*
 * Pairs an eDataImportInformationLevel with a text for one import report entry.
 */
namespace BrivoVik.Core.Definitions.DataImport.Implementation;

public class DataImportInformationElement
{
    public eDataImportInformationLevel Level { get; set; }
    public String UserInformation { get; set; }
}
