/*
 * MutTabelleItem holds one row of abaMutTabellen and derives a trigger name and trigger header
 * from its insert, update and delete flags. MutTabellenData reads these rows with Dapper for a
 * Mandant, also matching rows stored under Mandant 0. It writes the Aktiv flag back inside a
 * connection and transaction that the caller owns.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Sage100.Wawi.Mutation.Data
{
    public class MutTabelleItem
    {
        public short Mandant { get; set; }
        public string Tabelle { get; set; }
        public bool MitInsert { get; set; }
        public bool MitUpdate { get; set; }
        public bool MitDelete { get; set; }
        public bool IstObligatorisch { get; set; }
        public bool Aktiv { get; set; }

        [SqlIgnoreProperty]
        public string TriggerName
        {
            get
            {
                string triggerName = "TR";
                if (MitInsert) triggerName += "I";
                if (MitUpdate) triggerName += "U";
                if (MitDelete) triggerName += "D";
                triggerName += $@"_abaMut{Tabelle}";
                return triggerName;
            }
        }

        [SqlIgnoreProperty]
        public string TriggerDefinition
        {
            get
            {
                string triggerFor = string.Empty;
                if (MitInsert) triggerFor += "INSERT ";
                if (MitUpdate) triggerFor += string.IsNullOrWhiteSpace(triggerFor) ? "UPDATE " : ", UPDATE ";
                if (MitDelete) triggerFor += string.IsNullOrWhiteSpace(triggerFor) ? "DELETE " : ", DELETE ";
                return $@"{TriggerName} ON {Tabelle} FOR {triggerFor}";
            }
        }
    }

    public class MutTabellenData
    {
        public static IEnumerable<MutTabelleItem> GetList(Mandant mandant, bool aktiv )
        {
            // The flags are stored as -1 for true, so only tables with at least one tracked action
            // are listed, both the Mandant's own rows and the Mandant 0 rows.
            string sql = $@"SELECT * FROM abaMutTabellen WITH(ReadUncommitted) WHERE (Mandant = @Mandant OR Mandant = 0) AND (Aktiv = @Aktiv) AND ((MitInsert = -1) OR (MitUpdate = -1) OR (MitDelete = -1))";

            return GenericDeviceDapper.Query<MutTabelleItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, Aktiv = aktiv });
        }

        public static MutTabelleItem GetItem(Mandant mandant, string table)
        {
            // Returns null when no row matches the table for this Mandant or for Mandant 0.
            string sql = $@"SELECT * FROM abaMutTabellen WITH(ReadUncommitted) WHERE (Mandant = @Mandant OR Mandant = 0) AND (Tabelle = @Tabelle) ";

            return GenericDeviceDapper.QueryFirstOrDefault<MutTabelleItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, Tabelle = table });
        }

        public static void UpdateAktiv(IDbConnection conn, IDbTransaction trans, List<MutTabelleItem> items  )
        {
            string sql = $@"Update abaMutTabellen SET Aktiv = @Aktiv WHERE Mandant = @Mandant AND Tabelle= @Tabelle";

            // Each item runs as its own UPDATE in the caller's transaction and writes true as -1.
            // The exact Mandant match means an item read from a Mandant 0 row updates that row.
            items.ForEach(p => conn.Execute(sql, new { p.Mandant, Aktiv = p.Aktiv ? -1 : 0, p.Tabelle }, trans));
        }
    }
}
