/*
 * Sixteen car highlight kinds; None, NoHighlight and NotHighlighted are separate values, so a test
 * for one never matches the others.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eCarHighlightType
    {
        None,
        Category,
        ClassHighlight,
        ClassLeader,
        ClassLeaderExtra,
        Extra,
        Favorite,
        NoHighlight,
        NotHighlighted,
        PersonalHighlight,
        PitInLap,
        PitOutLap,
        Searching,
        Selected,
        Test1,
        Test2,
    }
}
