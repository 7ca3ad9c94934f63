/*
 * Describes one file an import expects: a description text, a file type and whether the file is
 * required. The two-argument constructor marks the file required, and the three-argument one lets
 * the caller choose.
 */
namespace BrivoVik.Core.Definitions.DataImport.Implementation;

public class ProtocolFileDescription : BrivoVik.Core.Definitions.DataImport.Interfaces.IProtocolImportDescription
{
    public string Description { get; set; }

    public string FileType { get; set; }

    public Boolean IsRequired { get; set; }

    public ProtocolFileDescription(string aDescription, string aFileType)
    {
        Description = aDescription;
        FileType = aFileType;
        IsRequired = true;
    }

    public ProtocolFileDescription(string aDescription, string aFileType, bool anIsRequired)
    {
        Description = aDescription;
        FileType = aFileType;
        IsRequired = anIsRequired;
    }
}
