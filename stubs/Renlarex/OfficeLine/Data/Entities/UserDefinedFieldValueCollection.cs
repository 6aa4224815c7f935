// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.UserDefinedFieldValueCollection: the
// user-defined field values of an entity.
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Data.Entities
{
    public class UserDefinedFieldValueCollection : List<UserDefinedField>
    {
        /// <summary>The field of that name (case-insensitive), or null.</summary>
        public UserDefinedField this[string name] => Find(f => string.Equals(f.Name, name, System.StringComparison.OrdinalIgnoreCase));
    }
}
