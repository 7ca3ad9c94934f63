/*
 * Implements IProtocolImportDescription with only a description text, set by the constructor and
 * changeable afterwards.
 */
namespace BrivoVik.Core.Definitions.DataImport.Implementation;

public class ProtocolImportCheckBoxDescription : BrivoVik.Core.Definitions.DataImport.Interfaces.IProtocolImportDescription
{
    public string Description { get; set; }
    
    public ProtocolImportCheckBoxDescription(string aDescription)
    {
        Description = aDescription;
    }
}
