// Stand-in for Microsoft.Office.Interop.Excel.Sheets (Excel's interop assembly): the worksheets of a
// workbook, found by 1-based position or by name.
using System.Collections;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Sheets : IEnumerable<Worksheet>
    {
        private readonly Workbook myWorkbook;

        internal Sheets(Workbook workbook)
        {
            myWorkbook = workbook;
        }

        public int Count => myWorkbook.Book.Worksheets.Count;

        /// <summary>The sheet at a 1-based position or with a name; any other index fails as in Excel.</summary>
        public Worksheet this[object index]
        {
            get
            {
                IXLWorksheet sheet = null;
                if (index is string name)
                {
                    myWorkbook.Book.Worksheets.TryGetWorksheet(name, out sheet);
                }
                else
                {
                    int position = Convert.ToInt32(index);
                    if (position >= 1 && position <= Count)
                    {
                        sheet = myWorkbook.Book.Worksheet(position);
                    }
                }
                if (sheet == null)
                {
                    throw new COMException("Invalid index.", unchecked((int)0x8002000B));
                }
                return new Worksheet(myWorkbook, sheet);
            }
        }

        /// <summary>Adds a new sheet named SheetN in front of the active sheet, as Excel does.</summary>
        public Worksheet Add()
        {
            IXLWorksheets sheets = myWorkbook.Book.Worksheets;
            IXLWorksheet active = sheets.FirstOrDefault(s => s.TabActive) ?? sheets.FirstOrDefault();
            int position = active?.Position ?? 1;
            int number = sheets.Count + 1;
            while (sheets.Contains("Sheet" + number))
            {
                number++;
            }
            return new Worksheet(myWorkbook, sheets.Add("Sheet" + number, position));
        }

        public IEnumerator<Worksheet> GetEnumerator() => myWorkbook.Book.Worksheets.OrderBy(s => s.Position).Select(s => new Worksheet(myWorkbook, s)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
