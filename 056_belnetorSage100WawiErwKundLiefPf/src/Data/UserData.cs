/*
 * Lists the names of the database roles a database user belongs to, read from the SQL Server
 * catalog views on the Mandant's main device.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class UserData
    {
        public static IEnumerable<string> GetBenutzergruppen(Mandant man, string userName)
        {
            // type 'R' limits the principals to database roles, and is_fixed_role = 0 drops
            // built-in roles such as db_owner. The name bound to @UserName comes from
            // man.Benutzer.Name.
            string sql = "SELECT DPR.name AS DatabaseRoleName "
                + "FROM sys.database_role_members AS DRM "
                + "INNER JOIN sys.database_principals AS DPR "
                + " ON DRM.role_principal_id = DPR.principal_id "
                + "WHERE DPR.type = 'R' "
                + "AND DPR.is_fixed_role = 0 "
                + "AND USER_NAME(DRM.member_principal_id) = @UserName";

            dynamic parameters = new { UserName = man.Benutzer.Name };

            return GenericDeviceDapper.QueryString(man.MainDevice, sql, parameters);
        }
    }
}
