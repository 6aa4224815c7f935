// Stand-in for the Renlarex host type Renlarex.OfficeLine.Engine.UserDefinedFieldManager (Mandant.UserDefinedFieldManager):
// the user-defined fields (USER_…) of a class as registered in USysClassFields.
using Renlarex.Core.Tools;

namespace Renlarex.OfficeLine.Engine
{
    public class UserDefinedFieldManager
    {
        private readonly Mandant _man;
        public UserDefinedFieldManager(Mandant man) { _man = man; }

        /// <summary>A new collection (values empty) of the fields registered for <paramref name="className"/>, in field-name order.</summary>
        public UserDefinedFieldCollection GetUserDefinedFields(string className)
        {
            var result = new UserDefinedFieldCollection();
            var cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT Field, Description, Size, Readonly, Type, Nullable, DefaultValue FROM USysClassFields WHERE Class = @Class ORDER BY Field");
            cmd.AppendInParameter("Class", typeof(string), className);
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                    result.Add(new UserDefinedField(r.GetString("Field"), r.GetString("Description"), r.GetInt32("Size"),
                        ConversionHelper.ToBoolean(r["Readonly"]), (UserDefinedFieldType)r.GetInt16("Type"),
                        ConversionHelper.ToBoolean(r["Nullable"]), r.GetString("DefaultValue")));
            return result;
        }
    }
}
