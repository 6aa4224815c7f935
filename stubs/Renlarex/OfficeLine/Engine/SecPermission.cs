// Stand-in for the Renlarex host: one permission of the security system (Mandant.Security.Permissions[name]).
namespace Renlarex.OfficeLine.Engine
{
    public class SecPermission
    {
        public string Name { get; set; }
        public string Description { get; set; }
    }
}
