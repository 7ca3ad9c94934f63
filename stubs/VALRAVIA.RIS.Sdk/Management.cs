// Stand-in for the VALRAVIA RIS server SDK (VALRAVIA.RIS.Sdk.dll), which no package registry serves.
// Management: the server's data sets. The RIS protocol held by this project (part 011) carries no data set
// listing, so the stand-in offers none.
using VALRAVIA.RIS.Sdk.Types;

namespace VALRAVIA.RIS.Sdk
{
    public class Management
    {
        private readonly IRisServerSdk _sdk;

        public Management(IRisServerSdk sdk)
        {
            _sdk = sdk;
        }

        public Task<DataSet[]> GetDataSetsAsync(int timeoutInMilliseconds) => Task.FromResult(new DataSet[0]);
    }
}
