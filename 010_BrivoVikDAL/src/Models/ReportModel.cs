/*
 * Carries the session ID, user name, report name and a CarArr string array for a report.
 */
namespace BrivoVik.DAL.Models
{
    public class ReportModel
    {
        public string SessionID { get; set; }
        public string UserName { get; set; }
        public string ReportName { get; set; }
        public string[] CarArr { get; set; }
    }
}
