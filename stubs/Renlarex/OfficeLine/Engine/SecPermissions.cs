// Stand-in for the Renlarex host: the permissions of the security system (Mandant.Security.Permissions), by name;
// a permission's description is its row of USysSecurityPermissions, else its name.
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Engine
{
    public class SecPermissions
    {
        private readonly GenericDevice _device;

        public SecPermissions(GenericDevice device) { _device = device; }

        public SecPermission this[string name]
        {
            get
            {
                var where = "Permission = '" + (name ?? string.Empty).Replace("'", "''") + "'";
                var description = Renlarex.Core.Tools.ConversionHelper.ToString(_device.Lookup.GetValue("Description", "USysSecurityPermissions", where));
                return new SecPermission { Name = name, Description = string.IsNullOrEmpty(description) ? name : description };
            }
        }
    }
}
