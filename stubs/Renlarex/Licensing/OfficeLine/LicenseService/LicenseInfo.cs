// Stand-in for the Renlarex host type Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo: which modules the ERP
// installation is licensed for. The stand-in has no licence and no licence server: no option is available.
namespace Renlarex.Licensing.OfficeLine.LicenseService
{
    public static class LicenseInfo
    {
        public static bool OptionAvailable(LicenseOptionsWawi option) => false;
    }
}
