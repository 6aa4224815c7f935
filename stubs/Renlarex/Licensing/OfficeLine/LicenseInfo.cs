// Stand-in for the Renlarex host: the ERP's own licence (Renlarex.Licensing.OfficeLine.LicenseInfo). No ERP licence is
// installed here, so no option is available.
using Renlarex.Licensing.OfficeLine.LicenseService;

namespace Renlarex.Licensing.OfficeLine
{
    public static class LicenseInfo
    {
        public static bool OptionAvailable(LicenseOptionsWawi option) => false;
    }
}
