/*
 * Signature for a worksheet that asks to be closed.
 */
namespace BrivoVik.Desktop.Definitions.Worksheet
{
    public delegate void RequestCloseWorksheetEventHandler(IWorksheetControl sender);
}
