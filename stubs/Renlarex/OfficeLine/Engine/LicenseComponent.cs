// Stand-in for the Renlarex host enum of the ERP's licensed options (Mandant.License.OptionAvailable).
namespace Renlarex.OfficeLine.Engine
{
    public enum LicenseComponent
    {
        Communication = 1
    }
}
