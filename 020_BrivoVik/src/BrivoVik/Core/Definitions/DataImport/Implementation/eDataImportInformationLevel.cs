/*
 * Two data import information levels; FATAL_ERROR is 0 and IMPORTANT_INFORMATION is 1.
 */
namespace BrivoVik.Core.Definitions.DataImport.Implementation
{
    public enum eDataImportInformationLevel
    {
        FATAL_ERROR,
        IMPORTANT_INFORMATION,
    }
}
