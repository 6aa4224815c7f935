// Stand-in for the Renlarex host type Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo: the application
// context of an Office Line connection (its company is the inherited Mandant), as the report engine and the data
// services pass it.
namespace Renlarex.OfficeLine.ControlCenter.Shared
{
    public class OfficeLineConnectionInfo : Renlarex.Shared.RealTimeData.Common.ApplicationContext
    {
    }
}
