/*
 * Attribute holding a Guid ID, a name and a version; the ID text goes through Guid.Parse, which
 * throws if it is not a valid GUID.
 */
namespace BrivoVik.Core.Definitions.DataImport.Implementation;

public class DataImporterAttribute : Attribute
{
    public Guid ID { get; set; }

    public String Name { get; set; }

    public String Version { get; set; }

    public DataImporterAttribute(String anID, String aName, String aVersion)
    {
        ID = Guid.Parse(anID);
        Name = aName;
        Version = aVersion;
    }
}
