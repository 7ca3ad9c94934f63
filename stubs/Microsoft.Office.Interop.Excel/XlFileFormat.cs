// Stand-in for Microsoft.Office.Interop.Excel.XlFileFormat (Excel's interop assembly): the file formats a
// sheet is saved in, with Excel's numbers.
namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat
    {
        xlCSV = 6
    }
}
