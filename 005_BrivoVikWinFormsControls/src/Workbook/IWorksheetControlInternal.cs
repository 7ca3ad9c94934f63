using DevComponents.DotNetBar;

using BrivoVik.Desktop.Definitions.Worksheet;

namespace BrivoVik.WinFormsControls.Workbook;

/// <summary>
/// Application needs to see it as a control, but the File menu manager needs to get the ribbon bar for playback.
/// </summary>
public interface IWorksheetControlInternal : IWorksheetControl
{
}
