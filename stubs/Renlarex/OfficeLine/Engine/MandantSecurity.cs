// Stand-in for the Renlarex host: the user privileges of a company (Mandant.Security). A privilege is a row of
// USysSecurityPrivileges (user, company, permission, option, right R/I/U/D, Erlaubt); a right with no row is granted,
// a row with Erlaubt = 0 denies it.
using System.Globalization;
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Engine
{
    public class MandantSecurity
    {
        private readonly GenericDevice _device;

        public MandantSecurity(GenericDevice device) { _device = device; Permissions = new SecPermissions(device); }

        /// <summary>The permissions by name (RENROZO batches, 086).</summary>
        public SecPermissions Permissions { get; }

        public bool ValidateUserPrivilegeRead(string permissionName, string optionName, string userName, short mandant) => Allowed("R", permissionName, optionName, userName, mandant);
        public bool ValidateUserPrivilegeInsert(string permissionName, string optionName, string userName, short mandant) => Allowed("I", permissionName, optionName, userName, mandant);
        public bool ValidateUserPrivilegeUpdate(string permissionName, string optionName, string userName, short mandant) => Allowed("U", permissionName, optionName, userName, mandant);
        public bool ValidateUserPrivilegeDelete(string permissionName, string optionName, string userName, short mandant) => Allowed("D", permissionName, optionName, userName, mandant);

        private bool Allowed(string right, string permissionName, string optionName, string userName, short mandant)
        {
            string Q(string s) => s == null ? "NULL" : "'" + s.Replace("'", "''") + "'";
            var where = "UserName = " + Q(userName) + " AND Mandant = " + mandant.ToString(CultureInfo.InvariantCulture) + " AND Permission = " + Q(permissionName)
                        + " AND ISNULL([Option], '') = " + Q(optionName ?? string.Empty) + " AND Recht = " + Q(right);
            if (_device.Lookup.RowCount("*", "USysSecurityPrivileges", where) == 0) return true;
            return Renlarex.Core.Tools.ConversionHelper.ToBoolean(_device.Lookup.GetValue("Erlaubt", "USysSecurityPrivileges", where));
        }
    }
}
