// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
namespace VALRAVIA.RIS.Sdk.Types
{
    public class DataSet
    {
        public string Identifier { get; set; }
        public string Code { get; set; }
    }
}
