/*
 * Keeps one header row per entry session and client in
 * abaTmpZusatzkostenBelegZrdngChargenSitzungen, keyed by Sitzung. Upsert first updates the row for
 * the session and inserts it only when no row was affected. When Sitzung is still 0, it first
 * takes a new id from BelegZuordnungChargeHelper. GetListByBenutzer lists a user's sessions with
 * the most recent change first, and Delete removes a session by its number within the client.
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
    public static class BelegZuordnungChargeSitzungData
    {
        /// <summary>
        /// Only Timestamp is named here, so the Sitzung supplied by the caller is written on
        /// insert.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new BelegZuordnungChargeSitzungItem(), Table, null, "Timestamp");

        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new BelegZuordnungChargeSitzungItem(), Table, Clause);

        private static readonly string SelectStatementBenutzer = SqlBuilder.GetSqlSelectString(new BelegZuordnungChargeSitzungItem(), Table, ClauseBenutzer);

        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new BelegZuordnungChargeSitzungItem(), Table, Clause, "Timestamp");

        private static readonly string UpsertStatement = UpdateStatement + "; IF (@@ROWCOUNT = 0) BEGIN " + InsertStatement + " END";

        private const string Clause = "Sitzung = @Sitzung AND Mandant = @Mandant";

        private const string ClauseBenutzer = "Benutzer = @Benutzer AND Mandant = @Mandant";

        private const string Table = "abaTmpZusatzkostenBelegZrdngChargenSitzungen";

        private static readonly string DeleteStatement = $"DELETE FROM {Table} WHERE {Clause}";

        public static BelegZuordnungChargeSitzungItem GetItem(Mandant man, int sitzung)
        {
            var param = new { Mandant = man.Id, Sitzung = sitzung };
            return man.MainDevice.QueryFirstOrDefault<BelegZuordnungChargeSitzungItem>(SelectStatement, param);
        }

        public static IList<BelegZuordnungChargeSitzungItem> GetListByBenutzer(Mandant man, string benutzer)
        {
            var param = new { Mandant = man.Id, Benutzer = benutzer };
            // The rows are sorted in memory after loading, newest DatumGeaendert first.
            return man.MainDevice.Query<BelegZuordnungChargeSitzungItem>(SelectStatementBenutzer, param).ToList().OrderByDescending(c => c.DatumGeaendert).ToList();
        }

        public static void Delete(Mandant man, BelegZuordnungChargeSitzungItem item) => Delete(man, item.Sitzung);

        public static void Delete(Mandant man, int sitzung)
        {
            var param = new { Mandant = man.Id, Sitzung = sitzung };
            man.MainDevice.Execute(DeleteStatement, param);
        }

        public static void Upsert(Mandant man, BelegZuordnungChargeSitzungItem item)
        {
            // A zero Sitzung marks a new session; the generated id is written back into the item,
            // so the caller holds the key that was stored.
            if (item.Sitzung == 0)
            {
                item.Sitzung = BelegZuordnungChargeHelper.CreateErfassungsId(man);
            }
            man.MainDevice.Execute(UpsertStatement, item);
        }
    }
}
