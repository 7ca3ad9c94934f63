// Stand-in for Microsoft.Office.Interop.Excel.Workbooks (Excel's interop assembly): the open workbooks of
// an Application.
using System.Collections;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks : IEnumerable<Workbook>
    {
        private readonly Application myApplication;
        private readonly List<Workbook> myWorkbooks = new List<Workbook>();

        internal Workbooks(Application application)
        {
            myApplication = application;
        }

        public int Count => myWorkbooks.Count;

        public Workbook Open(string filename)
        {
            var workbook = new Workbook(myApplication, filename);
            myWorkbooks.Add(workbook);
            return workbook;
        }

        internal void Remove(Workbook workbook) => myWorkbooks.Remove(workbook);

        public IEnumerator<Workbook> GetEnumerator() => myWorkbooks.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
