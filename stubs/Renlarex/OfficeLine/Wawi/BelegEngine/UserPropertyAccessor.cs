// Stand-in for the host's indexed properties Beleg.UserProperty(name) / BelegPosition.UserDefinedProperty(name), which
// VB reads and sets by name (C# callers use the get_/set_ methods): the value of the user field of that name in the
// object's UserProperties; setting an unknown name adds the field.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class UserPropertyAccessor
    {
        private readonly UserDefinedFieldCollection _fields;
        internal UserPropertyAccessor(UserDefinedFieldCollection fields) { _fields = fields; }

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
