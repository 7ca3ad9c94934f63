/*
 * Signature for a worksheet that asks to add another worksheet, passing itself and the new one.
 */
namespace BrivoVik.Desktop.Definitions.Worksheet
{
    public delegate void AddNewWorksheetEventHandler(IWorksheetControl sender, IWorksheetControl aNewWorksheet);
}
