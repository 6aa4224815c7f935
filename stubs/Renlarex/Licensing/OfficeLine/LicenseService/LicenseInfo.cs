// Stand-in for the Renlarex host type Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo: which modules the ERP
// installation itself is licensed for. The stand-in has no licence of its own: an option is available only when the
// host's configuration names it (user configuration section "Lizenz", key = option name, e.g. the host runner's
// --config Lizenz\Pps=1); otherwise it is not.
using Renlarex.Core.Tools;
using Renlarex.Settings.OfficeLine.ConfigurationService;

namespace Renlarex.Licensing.OfficeLine.LicenseService
{
    public static class LicenseInfo
    {
        public static bool OptionAvailable(LicenseOptionsWawi option)
            => ConversionHelper.ToBoolean(ConfigurationAccess.CurrentUserConfig.QueryValue("Lizenz", option.ToString(), false));
    }
}
