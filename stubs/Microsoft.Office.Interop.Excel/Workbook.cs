// Stand-in for Microsoft.Office.Interop.Excel.Workbook (Excel's interop assembly): an open workbook file.
// As in Excel, the file stays locked against other writers while the workbook is open. .xlsx and .xlsm
// are read and written by ClosedXML; .xls is read by ExcelDataReader (values only) and cannot be saved.
using System.IO;
using ClosedXML.Excel;
using ExcelDataReader;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbook
    {
        private FileStream myFile;
        private readonly bool myIsXls;

        internal Workbook(Application application, string filename)
        {
            Application = application;
            FullName = Path.GetFullPath(filename);
            myIsXls = string.Equals(Path.GetExtension(filename), ".xls", StringComparison.OrdinalIgnoreCase);
            try
            {
                myFile = new FileStream(FullName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
            }
            catch (UnauthorizedAccessException)
            {
                myFile = new FileStream(FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            }
            try
            {
                Book = myIsXls ? ReadXls(myFile) : new XLWorkbook(myFile);
            }
            catch
            {
                myFile.Dispose();
                throw;
            }
            Worksheets = new Sheets(this);
        }

        internal XLWorkbook Book { get; }

        public Application Application { get; }

        public string FullName { get; }

        public Sheets Worksheets { get; }

        /// <summary>Closes the workbook; it is saved first only when <paramref name="SaveChanges"/> is True.</summary>
        public void Close(object SaveChanges = null)
        {
            if (myFile == null)
            {
                return;
            }
            if (SaveChanges != null && Convert.ToBoolean(SaveChanges))
            {
                Save();
            }
            myFile.Dispose();
            myFile = null;
            Book.Dispose();
            Application.Workbooks.Remove(this);
        }

        private void Save()
        {
            if (myIsXls)
            {
                throw new NotSupportedException("Workbooks in the Excel 97-2003 format (.xls) can be read but not saved.");
            }
            using (var buffer = new MemoryStream())
            {
                Book.SaveAs(buffer);
                myFile.SetLength(0);
                buffer.Position = 0;
                buffer.CopyTo(myFile);
                myFile.Flush();
            }
        }

        /// <summary>Copies the values of every sheet of an .xls file into a new workbook.</summary>
        private static XLWorkbook ReadXls(Stream stream)
        {
            var book = new XLWorkbook();
            using (IExcelDataReader reader = ExcelReaderFactory.CreateBinaryReader(stream, new ExcelReaderConfiguration { LeaveOpen = true }))
            {
                do
                {
                    IXLWorksheet sheet = book.Worksheets.Add(reader.Name);
                    int row = 0;
                    while (reader.Read())
                    {
                        row++;
                        for (int column = 0; column < reader.FieldCount; column++)
                        {
                            object value = reader.GetValue(column);
                            if (value != null)
                            {
                                sheet.Cell(row, column + 1).Value = XLCellValue.FromObject(value);
                            }
                        }
                    }
                }
                while (reader.NextResult());
            }
            return book;
        }
    }
}
