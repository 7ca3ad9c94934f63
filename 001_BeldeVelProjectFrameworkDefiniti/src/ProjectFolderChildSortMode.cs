/*
 * Lists the two ways a project folder's children can be sorted: alphabetically or numerically.
 */
namespace BeldeVel.ProjectFramework.Definitions;

public enum ProjectFolderChildSortMode
{
    Alphabetical,
    Numerical
}
