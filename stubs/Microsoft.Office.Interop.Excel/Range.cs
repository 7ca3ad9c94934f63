// Stand-in for Microsoft.Office.Interop.Excel.Range (Excel's interop assembly): a block of cells of a
// worksheet whose values are read and written through ClosedXML.
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Range
    {
        private readonly IXLWorksheet mySheet;
        private readonly int myFirstRow;
        private readonly int myFirstColumn;
        private readonly int myLastRow;
        private readonly int myLastColumn;

        internal Range(IXLWorksheet sheet, int firstRow, int firstColumn, int lastRow, int lastColumn)
        {
            mySheet = sheet;
            myFirstRow = firstRow;
            myFirstColumn = firstColumn;
            myLastRow = lastRow;
            myLastColumn = lastColumn;
        }

        /// <summary>
        /// The cell at a 1-based row and column counted from the range's top left cell. Setting it writes
        /// the cell's value.
        /// </summary>
        public object this[object RowIndex, object ColumnIndex]
        {
            get
            {
                int row = myFirstRow + Convert.ToInt32(RowIndex) - 1;
                int column = myFirstColumn + Convert.ToInt32(ColumnIndex) - 1;
                return new Range(mySheet, row, column, row, column);
            }
            set
            {
                int row = myFirstRow + Convert.ToInt32(RowIndex) - 1;
                int column = myFirstColumn + Convert.ToInt32(ColumnIndex) - 1;
                new Range(mySheet, row, column, row, column).Value = value is Range cell ? cell.Value : value;
            }
        }

        /// <summary>
        /// One cell's value, or for several cells a 1-based [row, column] array. Setting an array fills the
        /// cells from the top left; setting a single value fills every cell.
        /// </summary>
        public object Value
        {
            get
            {
                if (myFirstRow == myLastRow && myFirstColumn == myLastColumn)
                {
                    return ToObject(mySheet.Cell(myFirstRow, myFirstColumn).Value);
                }
                var values = (object[,])Array.CreateInstance(typeof(object), new[] { myLastRow - myFirstRow + 1, myLastColumn - myFirstColumn + 1 }, new[] { 1, 1 });
                for (int row = myFirstRow; row <= myLastRow; row++)
                {
                    for (int column = myFirstColumn; column <= myLastColumn; column++)
                    {
                        values[row - myFirstRow + 1, column - myFirstColumn + 1] = ToObject(mySheet.Cell(row, column).Value);
                    }
                }
                return values;
            }
            set
            {
                if (value is Array array && array.Rank == 2)
                {
                    // A smaller array leaves the rest of the range untouched in this stub, whereas
                    // Excel writes #N/A into the cells that the array does not reach.
                    int rows = Math.Min(array.GetLength(0), myLastRow - myFirstRow + 1);
                    int columns = Math.Min(array.GetLength(1), myLastColumn - myFirstColumn + 1);
                    for (int row = 0; row < rows; row++)
                    {
                        for (int column = 0; column < columns; column++)
                        {
                            object item = array.GetValue(array.GetLowerBound(0) + row, array.GetLowerBound(1) + column);
                            mySheet.Cell(myFirstRow + row, myFirstColumn + column).Value = XLCellValue.FromObject(item);
                        }
                    }
                    return;
                }
                XLCellValue cellValue = XLCellValue.FromObject(value);
                for (int row = myFirstRow; row <= myLastRow; row++)
                {
                    for (int column = myFirstColumn; column <= myLastColumn; column++)
                    {
                        mySheet.Cell(row, column).Value = cellValue;
                    }
                }
            }
        }

        private static object ToObject(XLCellValue value)
        {
            switch (value.Type)
            {
                case XLDataType.Blank:
                    return null;
                case XLDataType.Boolean:
                    return value.GetBoolean();
                case XLDataType.Number:
                    return value.GetNumber();
                case XLDataType.DateTime:
                    return value.GetDateTime();
                case XLDataType.TimeSpan:
                    return value.GetTimeSpan();
                case XLDataType.Error:
                    // An error cell gives ClosedXML's error value in this stub, whereas Excel's
                    // interop gives an Int32 error code.
                    return value.GetError();
                default:
                    return value.GetText();
            }
        }
    }
}
