// Stand-in for the Renlarex host: the ERP's own module licences of a company (Mandant.License). No ERP licence exists
// here, so no licensed option (communication package, …) is available.
namespace Renlarex.OfficeLine.Engine
{
    public class MandantLicense
    {
        public bool OptionAvailable(LicenseComponent component) => false;
    }
}
