using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    public static class DataServiceHelper
    {
        /// <summary>
        /// Kopiert Info für IsDirty von einem ParameterBag-Objekt in einem anderen
        /// </summary>
        /// <param name="bagFrom">Von da es kopiert wird</param>
        /// <param name="bagTo">Ordner, wohin es kopiert wird</param>
        public static void CopyIsDirtyTag(ParameterBag bagFrom, ParameterBag bagTo)
        {
            // The flag is copied only when the source has it; an existing target value is
            // otherwise left untouched.
            if (bagFrom.ExistParameter("IsDirty")) bagTo.ShortValues["IsDirty"] = bagFrom.ShortValues["IsDirty"];
        }
        /// <summary>
        /// Kopiert Info für UUID von einem ParameterBag-Objekt in einem anderen
        /// </summary>
        /// <param name="bagFrom">Von da es kopiert wird</param>
        /// <param name="bagTo">Ordner, wohin es kopiert wird</param>
        public static void CopyUuidTag(ParameterBag bagFrom, ParameterBag bagTo)
        {
            // Same rule as for IsDirty: a missing "$uuid" in the source leaves the target
            // unchanged.
            if (bagFrom.ExistParameter("$uuid")) bagTo.StringValues["$uuid"] = bagFrom.StringValues["$uuid"];
        }
        /// <summary>
        /// Holt IsDirty Info aus ParameterBag (ist es Artikel geändert?)
        /// </summary>
        /// <param name="bag">Parameter-Bag</param>
        /// <returns>null = kein Eintrag vorhanden; false = nicht geändert; true = geändert</returns>
        public static bool? GetIsDirtyTag(ParameterBag bag)
        {
            // Null separates "no entry" from "not changed", so callers must not treat null as
            // false.
            if (bag.ExistParameter("IsDirty") == false) return null;
            return ConversionHelper.ToBoolean(bag.ShortValues["IsDirty"]);
        }
        /// <summary>
        /// Holt UUID Info aus ParameterBag
        /// </summary>
        /// <param name="bag">Parameter-Bag</param>
        public static string GetUuid(ParameterBag bag)
        {
            // A missing "$uuid" gives an empty string, never null.
            if (bag.ExistParameter("$uuid")) return ConversionHelper.ToString(bag.StringValues["$uuid"]);
            return string.Empty;
        }
    }
}
