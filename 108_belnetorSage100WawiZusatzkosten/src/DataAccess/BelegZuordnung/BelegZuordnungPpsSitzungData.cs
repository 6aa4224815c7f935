/*
 * Holds one header row per production-planning assignment session and client in
 * abaTmpZusatzkostenBelegZrdngPpsSitzungen, keyed by Sitzung. Upsert tries an update of that key
 * and inserts only when nothing matched, after first drawing a new id from BelegZuordnungPpsHelper
 * when Sitzung is 0. GetListByBenutzer returns a user's sessions ordered by their last change,
 * newest first. Delete removes a session within the client.
 */
using System.Collections.Generic;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung
{
    public static class BelegZuordnungPpsSitzungData
    {
        /// <summary>
        /// Only Timestamp is named for the builder, so the insert writes the Sitzung the caller or
        /// Upsert set.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new BelegZuordnungPpsSitzungItem(), Table, null, "Timestamp");

        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new BelegZuordnungPpsSitzungItem(), Table, Clause);

        private static readonly string SelectStatementBenutzer = SqlBuilder.GetSqlSelectString(new BelegZuordnungPpsSitzungItem(), Table, ClauseBenutzer);

        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new BelegZuordnungPpsSitzungItem(), Table, Clause, "Timestamp");

        private static readonly string UpsertStatement = UpdateStatement + "; IF (@@ROWCOUNT = 0) BEGIN " + InsertStatement + " END";

        private const string Clause = "Sitzung = @Sitzung AND Mandant = @Mandant";

        private const string ClauseBenutzer = "Benutzer = @Benutzer AND Mandant = @Mandant";

        private const string Table = "abaTmpZusatzkostenBelegZrdngPpsSitzungen";

        private static readonly string DeleteStatement = $"DELETE FROM {Table} WHERE {Clause}";

        public static BelegZuordnungPpsSitzungItem GetItem(Mandant man, int sitzung)
        {
            var param = new { Mandant = man.Id, Sitzung = sitzung };
            return man.MainDevice.QueryFirstOrDefault<BelegZuordnungPpsSitzungItem>(SelectStatement, param);
        }

        public static IList<BelegZuordnungPpsSitzungItem> GetListByBenutzer(Mandant man, string benutzer)
        {
            var param = new { Mandant = man.Id, Benutzer = benutzer };
            // The ordering is applied after the query returns, with the most recently changed
            // session first.
            return man.MainDevice.Query<BelegZuordnungPpsSitzungItem>(SelectStatementBenutzer, param).ToList().OrderByDescending(c => c.DatumGeaendert).ToList();
        }

        public static void Delete(Mandant man, BelegZuordnungPpsSitzungItem item) => Delete(man, item.Sitzung);

        public static void Delete(Mandant man, int sitzung)
        {
            var param = new { Mandant = man.Id, Sitzung = sitzung };
            man.MainDevice.Execute(DeleteStatement, param);
        }

        public static void Upsert(Mandant man, BelegZuordnungPpsSitzungItem item)
        {
            // Sitzung 0 means the session has no id yet; the new one is stored in the item before
            // the upsert, so the caller can use it afterwards.
            if (item.Sitzung == 0)
            {
                item.Sitzung = BelegZuordnungPpsHelper.CreateErfassungsId(man);
            }
            man.MainDevice.Execute(UpsertStatement, item);
        }
    }
}
