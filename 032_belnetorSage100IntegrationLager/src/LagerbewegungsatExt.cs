/*
 * Reads the user-defined field values of a Lagerbewegungsart for a Mandant. UserProperties hands
 * off to UserDefinedFieldsHelper, which takes the field definitions registered under the class
 * name, selects one column per field from the ELBELORLagerbewegungsarten row with the matching
 * Bewegungsart, and writes each value into the field's Value. A nested cache keeps one collection
 * per Bewegungsart in a concurrent dictionary.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Linq;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace belnetor.Sage100.Integration.Lager
{
    /// <summary>
    /// Extension methods to <see cref="Lagerbewegungsart"/>
    /// </summary>
    public static class LagerbewegungsatExt
    {
        /// <summary>
        /// Returns the UserDefined Fields from Sage for the specified Lagerbewegungsart
        /// </summary>
        /// <param name="lagerbewegungsart"></param>
        /// <param name="man"></param>
        /// <returns></returns>
        public static UserDefinedFieldCollection UserProperties(this Lagerbewegungsart lagerbewegungsart, Mandant man)
        {
            // Each call reads the definitions again and, if any exist, runs the query again.
            return UserDefinedFieldsHelper.GetUserDefinedFields(man, lagerbewegungsart);
        }

        static class LagerbewegungsartenCache
        {
            /// <summary>
            /// The key is the Bewegungsart alone, and the Mandant takes no part in it. The first
            /// collection stored for a Bewegungsart is therefore returned for any later Mandant.
            /// </summary>
            static readonly ConcurrentDictionary<string, UserDefinedFieldCollection> _lagerbewegungsarten = new ConcurrentDictionary<string, UserDefinedFieldCollection>();

            static string GetCollectionKey(Lagerbewegungsart lagerbewegungsart)
            {
                return lagerbewegungsart.Bewegungsart;
            }

            public static UserDefinedFieldCollection GetUserDefinedFields(Mandant man, Lagerbewegungsart lagerbewegungsart)
            {
                string key = GetCollectionKey(lagerbewegungsart);
                UserDefinedFieldCollection result;
                if (_lagerbewegungsarten.TryGetValue(key, out result))
                    return result;

                result = UserDefinedFieldsHelper.GetUserDefinedFields(man, lagerbewegungsart);
                // If another thread stored the key first, TryAdd keeps that entry, and this call
                // still returns its own collection.
                _lagerbewegungsarten.TryAdd(key, result);
                return result;
            }
        }

        class UserDefinedFieldsHelper
        {
            private static string GetClassName()
            {
                return "Lagerbewegungsart";
            }

            private static string GetTableName()
            {
                return "ELBELORLagerbewegungsarten";
            }

            /// <summary>
            /// Returns all added User Defined Fields for this Lagerbewegungsart
            /// </summary>
            /// <returns></returns>
            public static UserDefinedFieldCollection GetUserDefinedFields(Mandant man, Lagerbewegungsart lagerbewegungsart)
            {
                string className = GetClassName();
                // The Name of each definition, lower-cased, also serves as the column name in the
                // select.
                UserDefinedFieldCollection result = man.UserDefinedFieldManager.GetUserDefinedFields(className);

                // Column names are the lower-cased field names and the key is quoted by
                // ToSqlString. If no fields are defined the empty collection is returned without a
                // query.
                if (!result.Any())
                    return result;
                string selectSql = "select " + string.Join(",", result.Select(x => x.Name.ToLower())) + " from " + GetTableName() + " where Bewegungsart = " + lagerbewegungsart.Bewegungsart.ToSqlString();
                using (IGenericReader reader = man.MainDevice.GenericConnection.ExecuteReader(selectSql.ToString()))
                {
                    // Values are overwritten for each row, so the last matching row read wins.
                    // With no row, the values stay as the manager returned them.
                    while (reader.Read())
                    {
                        foreach (UserDefinedField fld in result)
                            fld.Value = reader.GetValue(fld.Name.ToLower());
                    }
                }
                return result;
            }
        }
    }
}
