// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.UserDefinedFieldValueCollection: the
// user-defined field values of an entity.
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Data.Entities
{
    public class UserDefinedFieldValueCollection : List<UserDefinedField>
    {
    }
}
