/*
 * Runs the stored procedures configured for a document-type event. GetEvents reads the active
 * configuration rows in priority order. ProcessBelegartEvent calls each listed procedure with
 * parameters bound from the request by name and collects one result per procedure.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MdeBelegartenEventData
    {
        public static IEnumerable<MdeBelegartenEventItem> GetEvents(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen, string eventName)
        {
            // Rows for the exact code and for the wildcard '*' both qualify. Grouping without
            // Kennzeichen merges a procedure configured under both into one row. The
            // readuncommitted hint reads without waiting on locks and can return uncommitted rows.
            const string clause = "select Mandant, Max(Kennzeichen) Kennzeichen, Priority, Event, StoredProcedure from abaMdeBelegartenEvents with (readuncommitted) where Mandant = @manId and (Kennzeichen = @kennzeichen or Kennzeichen = '*') and Event = @eventName and Aktiv = -1 group by Mandant, Priority, Event, StoredProcedure  order by priority ";
            IEnumerable<MdeBelegartenEventItem> events = conn.Query<MdeBelegartenEventItem>(clause, new { manId, kennzeichen, eventName }, trans);

            return events;
        }

        public static IEnumerable<T> ProcessBelegartEvent<T>(IDbConnection conn, IDbTransaction trans, MdeBelegartenEventRequest request)
        {
            List<T> result = new List<T>();
            System.Reflection.PropertyInfo[] properties = request.GetType().GetProperties();

            IEnumerable<MdeBelegartenEventItem> events = GetEvents(conn, trans, request.Mandant, request.Kennzeichen, request.EventName);
            if (!events.Any())
                return result;

            foreach (string sp in events.Select(a => a.StoredProcedure))
            {
                try
                {
                    const string parameterSql = "select p.name ParameterName FROM sys.parameters p where p.object_id = OBJECT_ID(@spName)";
                    // Substring(1) strips the leading @, so @Menge matches the property Menge.
                    // Parameters with no matching property are not bound.
                    IEnumerable<string> spParameters = conn.Query<string>(parameterSql, new { spName = sp }, trans).Select(a => a.Substring(1));
                    DynamicParameters queryParamters = new DynamicParameters();
                    foreach (string prm in spParameters)
                    {
                        System.Reflection.PropertyInfo property = Array.Find(properties, p => p.Name == prm);
                        if(property !=null)
                             queryParamters.Add(prm, property.GetValue(request));
                    }

                    // When the procedure returns no row, default(T) is still added, so the result
                    // holds one entry per event.
                    T resultItem = conn.QueryFirstOrDefault<T>(sp, queryParamters, commandType: CommandType.StoredProcedure, transaction: trans);
                    result.Add(resultItem);

                }
                catch
                {
                    // The exception is rethrown unchanged, so a failing procedure stops the loop
                    // and the remaining procedures do not run.
                    throw;
                }

            }

            return result;
        }
    }
}
