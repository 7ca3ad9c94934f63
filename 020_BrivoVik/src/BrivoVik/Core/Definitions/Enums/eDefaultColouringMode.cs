/*
 * Default colouring choice; CarMake is zero and so the default.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eDefaultColouringMode
    {
        CarMake,
        CarMakeOrTeam,
    }
}
