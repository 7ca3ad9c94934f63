// Stand-in for Microsoft.Office.Interop.Excel.Application (Excel's interop assembly; there is no COM and no
// Excel here). It carries Excel's ProgId, so Visual Basic's CreateObject("Excel.Application") makes it
// as well as New. Workbooks are read and written by ClosedXML (.xlsx, .xlsm) and read by ExcelDataReader
// (.xls).
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ProgId("Excel.Application")]
    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
        }

        public bool Visible { get; set; }

        public Workbooks Workbooks { get; }

        /// <summary>Runs a VBA macro of an open workbook. There is no VBA here: it always fails.</summary>
        public object Run(object macro, params object[] args)
        {
            throw new COMException("Cannot run the macro '" + macro + "'. Macros are not available.", unchecked((int)0x800A03EC));
        }

        /// <summary>Closes every open workbook without saving.</summary>
        public void Quit()
        {
            foreach (Workbook workbook in Workbooks.ToList())
            {
                workbook.Close(false);
            }
        }
    }
}
