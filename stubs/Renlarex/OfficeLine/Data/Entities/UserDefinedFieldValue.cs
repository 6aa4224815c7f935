// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.UserDefinedFieldValue: one user-defined field
// of an entity item with its value (the items of UserDefinedFieldValueCollection).
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Data.Entities
{
    public class UserDefinedFieldValue : UserDefinedField
    {
        public UserDefinedFieldValue(string name, string caption, int size, bool readOnly, object type, bool nullable, string defaultValue)
            : base(name, caption, size, readOnly, type, nullable, defaultValue) { }
    }
}
