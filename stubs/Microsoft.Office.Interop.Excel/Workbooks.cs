// Stand-in for Microsoft.Office.Interop.Excel.Workbooks (Excel's interop assembly): the open workbooks of
// an Application.
using System.Collections;
using System.IO;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks : IEnumerable<Workbook>
    {
        private readonly Application myApplication;
        private readonly List<Workbook> myWorkbooks = new List<Workbook>();
        private static readonly List<Workbook> ourOpenWorkbooks = new List<Workbook>();

        /// <summary>The workbook that some Application of this process has open under that path, or null
        /// (what binding the file's moniker gives in Excel).</summary>
        public static Workbook FindOpen(string path)
        {
            string fullName = Path.GetFullPath(path);
            lock (ourOpenWorkbooks)
            {
                return ourOpenWorkbooks.FirstOrDefault(w => string.Equals(w.FullName, fullName, StringComparison.OrdinalIgnoreCase));
            }
        }

        internal Workbooks(Application application)
        {
            myApplication = application;
        }

        public int Count => myWorkbooks.Count;

        public Workbook Open(string filename)
        {
            var workbook = new Workbook(myApplication, filename);
            myWorkbooks.Add(workbook);
            lock (ourOpenWorkbooks) ourOpenWorkbooks.Add(workbook);
            return workbook;
        }

        internal void Remove(Workbook workbook)
        {
            myWorkbooks.Remove(workbook);
            lock (ourOpenWorkbooks) ourOpenWorkbooks.Remove(workbook);
        }

        public IEnumerator<Workbook> GetEnumerator() => myWorkbooks.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
