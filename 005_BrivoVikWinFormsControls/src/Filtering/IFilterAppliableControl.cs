namespace BrivoVik.WinFormsControls.Filtering;

/// <summary>
/// Indicates that a control has been offered a FilterObject and can use it to filter its contents
/// </summary>
public interface IFilterAppliableControl
{
    #region Public Methods

    /// <summary>
    /// The control decides how the offered filter narrows its own contents.
    /// </summary>
    public void ApplyFilter(FilterObject filterObject);

    #endregion
}
