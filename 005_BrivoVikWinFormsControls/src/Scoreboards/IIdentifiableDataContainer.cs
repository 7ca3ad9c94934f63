namespace BrivoVik.WinFormsControls.Scoreboards;

public interface IIdentifiableDataContainer
{
    /// <summary>
    /// ItemID alone may repeat across lines; pair it with SecondarySortID to single one out.
    /// </summary>
    string ItemID { get; }

    /// <summary>
    /// This is used when the weather is mixed by the dashboard, where we will display one line for each
    /// driver/tyre combination - which means that the "ItemID" is no longer uniquely identifying the line
    /// </summary>
    string SecondarySortID { get; }
}
