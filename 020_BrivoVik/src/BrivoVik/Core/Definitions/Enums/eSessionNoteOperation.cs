/*
 * The change made to a session note: create, delete or update.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eSessionNoteOperation
    {
        Create,
        Delete,
        Update,
    }
}
