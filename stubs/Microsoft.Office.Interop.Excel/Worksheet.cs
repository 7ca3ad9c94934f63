// Stand-in for Microsoft.Office.Interop.Excel.Worksheet (Excel's interop assembly): one sheet of an open
// workbook, backed by a ClosedXML worksheet.
using System.Globalization;
using System.IO;
using System.Text;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Worksheet
    {
        private readonly Workbook myWorkbook;

        internal Worksheet(Workbook workbook, IXLWorksheet sheet)
        {
            myWorkbook = workbook;
            Sheet = sheet;
        }

        internal IXLWorksheet Sheet { get; }

        public string Name
        {
            get => Sheet.Name;
            set => Sheet.Name = value;
        }

        /// <summary>All cells of the sheet.</summary>
        public Range Cells => new Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber);

        /// <summary>The cells of an A1-style address such as "B2" or "B2:D7".</summary>
        public Range Range(object Cell1)
        {
            IXLRangeAddress address = Sheet.Range(Convert.ToString(Cell1, CultureInfo.InvariantCulture)).RangeAddress;
            return new Range(Sheet, address.FirstAddress.RowNumber, address.FirstAddress.ColumnNumber, address.LastAddress.RowNumber, address.LastAddress.ColumnNumber);
        }

        /// <summary>Copies the sheet in front of <paramref name="Before"/>, named like Excel names a copy: "Name (2)".</summary>
        public void Copy(object Before)
        {
            var before = (Worksheet)Before;
            IXLWorksheets sheets = myWorkbook.Book.Worksheets;
            string name;
            int number = 2;
            do
            {
                string suffix = " (" + number.ToString(CultureInfo.InvariantCulture) + ")";
                name = (Sheet.Name.Length + suffix.Length > 31 ? Sheet.Name.Substring(0, 31 - suffix.Length) : Sheet.Name) + suffix;
                number++;
            }
            while (sheets.Contains(name));
            Sheet.CopyTo(name, before.Sheet.Position);
        }

        /// <summary>Saves the sheet's cells as shown, comma separated with CRLF line ends in the Windows-1252 code page (Excel's CSV).</summary>
        public void SaveAs(string Filename, object FileFormat)
        {
            if (!(FileFormat is XlFileFormat format) || format != XlFileFormat.xlCSV)
            {
                throw new NotSupportedException("Only the CSV format can be saved.");
            }
            var text = new StringBuilder();
            IXLRange used = Sheet.RangeUsed();
            if (used != null)
            {
                foreach (IXLRangeRow row in used.Rows())
                {
                    text.Append(string.Join(",", row.Cells().Select(c => CsvField(c.GetFormattedString()))));
                    text.Append("\r\n");
                }
            }
            File.WriteAllText(Filename, text.ToString(), Encoding.GetEncoding(1252));
        }

        private static string CsvField(string value)
        {
            return value.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0 ? "\"" + value.Replace("\"", "\"\"") + "\"" : value;
        }
    }
}
