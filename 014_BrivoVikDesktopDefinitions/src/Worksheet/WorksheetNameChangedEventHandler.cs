/*
 * Signature that reports a worksheet's new name along with the worksheet itself.
 */
using System;



namespace BrivoVik.Desktop.Definitions.Worksheet
{
    public delegate void WorksheetNameChangedEventHandler(IWorksheetControl sender, String aNewName);
}
