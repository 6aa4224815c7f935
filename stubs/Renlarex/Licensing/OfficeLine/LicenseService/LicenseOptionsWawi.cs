// Stand-in for the Renlarex host: licensed options of the ERP's merchandise management (Renlarex.Licensing.OfficeLine.LicenseService.LicenseOptionsWawi).
namespace Renlarex.Licensing.OfficeLine.LicenseService
{
    public enum LicenseOptionsWawi { ERPAnbindung = 1 }
}
