namespace BrivoVik.Core.Definitions.DataImport.Interfaces
{
    /// <summary>
    /// One file or option an importer asks for.
    /// </summary>
    public interface IProtocolImportDescription
    {
        string Description { get; set; }
    }
}
