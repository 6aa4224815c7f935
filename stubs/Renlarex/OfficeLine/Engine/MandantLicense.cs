// Stand-in for the Renlarex host: the ERP's own module licences of a company (Mandant.License). No ERP licence exists
// here, so no licensed option (communication package, …) is available.
namespace Renlarex.OfficeLine.Engine
{
    public class MandantLicense
    {
        public bool OptionAvailable(LicenseComponent component) => false;

        /// <summary>Checks the licence of a module by its number (019 asks 4 for batches): none is licensed here.</summary>
        public bool Validate(int module) => false;
    }
}
