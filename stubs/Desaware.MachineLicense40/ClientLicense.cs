// Stand-in for the licence library Desaware MachineLicense (Desaware.MachineLicense40.dll), which no package registry serves.
// It ALWAYS refuses: verification answers unlicensed, and neither a key nor a demo can be installed.
// It holds no keys and checks none.
namespace Desaware.MachineLicense40
{
    public class ClientLicense
    {
        /// <summary>Days left in a demo; there is never a demo here.</summary>
        public int DemoDaysRemaining => 0;

        /// <summary>Refreshes the stored licence settings; there are none to refresh.</summary>
        public void UpdateLicense(bool force)
        {
        }

        /// <summary>Always unlicensed.</summary>
        public ValidationStatus VerifyLicense(bool force) => ValidationStatus.Unlicensed;

        /// <summary>No key is accepted.</summary>
        public InstallErrorResults InstallLicense(string installationCode, InstallationModes mode) => InstallErrorResults.InvalidProductLicense;

        /// <summary>No demo can be installed: there is no licence server.</summary>
        public InstallErrorResults InstallDemo(InstallationModes mode) => InstallErrorResults.WebServiceNotAvailable;
    }
}
