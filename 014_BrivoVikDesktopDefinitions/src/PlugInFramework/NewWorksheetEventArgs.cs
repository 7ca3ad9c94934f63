/*
 * Event payload with an untyped workbook object and a worksheet control, both set after
 * construction.
 */
using BrivoVik.Desktop.Definitions.Worksheet;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class NewWorksheetEventArgs : EventArgs
    {
        public Object TargetWorkbook { get; set; }

        public IWorksheetControl NewWorksheet { get; set; }
    }
}
