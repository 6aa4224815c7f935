// Stand-in for the Renlarex host: the user-defined fields of a class, rows of USysClassFields (Renlarex.OfficeLine.Engine.UserDefinedFieldManager).
using System;
using System.Globalization;

namespace Renlarex.OfficeLine.Engine
{
    public class UserDefinedFieldManager
    {
        private readonly Mandant _man;

        public UserDefinedFieldManager(Mandant man) { _man = man; }

        public UserDefinedFieldCollection GetUserDefinedFields(string className)
        {
            var list = new UserDefinedFieldCollection();
            using (var cmd = _man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = _man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Field, Description, Size, Readonly, Type, Nullable, DefaultValue FROM USysClassFields WHERE Class = @c ORDER BY Field";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "c", className);
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                        list.Add(new UserDefinedField(r.GetString(0), r.IsDBNull(1) ? null : r.GetString(1), r.IsDBNull(2) ? 0 : Convert.ToInt32(r.GetValue(2), CultureInfo.InvariantCulture),
                            !r.IsDBNull(3) && Convert.ToInt32(r.GetValue(3), CultureInfo.InvariantCulture) != 0, r.IsDBNull(4) ? null : r.GetValue(4),
                            r.IsDBNull(5) || Convert.ToInt32(r.GetValue(5), CultureInfo.InvariantCulture) != 0, r.IsDBNull(6) ? null : r.GetString(6)));
            }
            return list;
        }
    }
}
