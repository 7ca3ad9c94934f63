/*
 * Worksheet that accepts an untyped argument object through ReceiveArgs.
 */
using BrivoVik.Desktop.Definitions.Worksheet;

namespace BrivoVik.WinFormsControls.Workbook;

public interface IArgsReceiverWorksheet
{
    void ReceiveArgs(object args);
}
