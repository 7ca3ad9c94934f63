/*
 * The only sort category, car, is zero, so the default.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eRowSortCategory
    {
        car,
    }
}
