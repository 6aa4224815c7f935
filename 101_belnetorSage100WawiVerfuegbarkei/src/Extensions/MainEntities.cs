/*
 * Adds a lookup by field name to user-defined field collections that ignores letter case by
 * lowering both names.
 */
using System.Linq;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.Tool;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Database;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions
{
    /// <summary>
    /// Extensions for the benutzerdefinierten Felder
    /// </summary>
    public static class MainEntities
    {
        public static bool ContainsField(this UserDefinedFieldValueCollection aUserFields, string fieldName)
        {
            // Compares the lowercased names, so "User_Standort" matches "USER_STANDORT".
            return aUserFields.Any(x => x.Name.ToLower() == fieldName.ToLower());
        }
    }
}
