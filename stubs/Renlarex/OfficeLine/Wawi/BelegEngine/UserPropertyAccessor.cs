// Stand-in for the Renlarex host: the indexed property UserProperty(name) of Beleg and BelegPosition as Visual Basic
// reads and writes it (pos.UserProperty("USER_x") = value); reads and writes the object's UserProperties collection.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class UserPropertyAccessor
    {
        private readonly UserDefinedFieldCollection _fields;
        public UserPropertyAccessor(UserDefinedFieldCollection fields) { _fields = fields; }

        public object this[string name]
        {
            get => _fields[name]?.Value;
            set
            {
                var f = _fields[name];
                if (f == null) _fields.Add(f = new UserDefinedField(name, name, 0, false, null, true, null));
                f.Value = value;
            }
        }
    }
}
