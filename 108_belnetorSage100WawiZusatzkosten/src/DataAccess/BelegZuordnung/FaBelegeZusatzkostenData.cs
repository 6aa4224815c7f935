/*
 * Reads, writes, hard-deletes and soft-deletes rows of the abaFaBelegeZusatzkosten table, always
 * through the client's MainDevice and the DapperTools wrapper. Rows are keyed by client, reference
 * type, document ID and, optionally, position. The select, insert and update texts come from
 * SqlBuilder and a blank FaBelegeZusatzkostenItem when the class is first used. The three
 * document-based methods share one recipe: EK or VK becomes ReferenzTyp, position 0 means the
 * whole document, the assignment kind is always filtered, and extra AND fragments are appended to
 * a base statement.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using Renlarex.OfficeLine.Data;
using belnetor.Shared.Data;
using System.Linq;
using DapperTools = belnetor.Sage100.Integration.Data.GenericDeviceDapper;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung
{
    /// <summary>
    /// The statement texts are static fields initialized in declaration order, so UpsertStatement
    /// has to stay below UpdateStatement and InsertStatement. Table and the clauses are constants
    /// and can be referenced from any position.
    /// </summary>
    public static class FaBelegeZusatzkostenData
    {
        /// <summary>
        /// Select-Statement für die Zuordnungen eines Belegs
        /// </summary>
        private static readonly string SelectStatementBelegzuordung = SqlBuilder.GetSqlSelectString(new FaBelegeZusatzkostenItem(), Table, ClauseBelegzuordung);

        /// <summary>
        /// Insert-Statement
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new FaBelegeZusatzkostenItem(), Table);

        /// <summary>
        /// Update-Statement 
        /// </summary>
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new FaBelegeZusatzkostenItem(), Table, Clause);

        /// <summary>
        /// Update-Or-Insert-Statement
        /// </summary>
        private static readonly string UpsertStatement = UpdateStatement + "; IF (@@ROWCOUNT = 0) BEGIN " + InsertStatement + " END";

        /// <summary>
        /// Löschen der Zuordnungen aus der Tabelle abaFaBelegeZusatzkosten bei Löschung oder Zuordnung eines Belegs
        /// </summary>
        private static readonly string DeleteStatementBelegzuordung = "DELETE FROM abaFaBelegeZusatzkosten WHERE Mandant = @Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID";

        /// <summary>
        /// Löschen der Zuordnungen aus der Tabelle abaFaBelegeZusatzkosten bei Löschung oder Zuordnung einer Position
        /// </summary>
        private static readonly string SetDeleteFlagStatementBelegzuordung = "UPDATE abaFaBelegeZusatzkosten SET IstGeloescht = -1 WHERE Mandant = @Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID AND IstGeloescht=0";

        /// <summary>
        /// Metadaten: Archiv-Tabelle
        /// </summary>
        private const string Table = "abaFaBelegeZusatzkosten";

        /// <summary>
        /// Metadaten: Selektionsbedingung
        /// </summary>
        private const string Clause = "ID=@ID AND Mandant = @Mandant";

        /// <summary>
        /// Metadaten: Selektionsbedingung Beleg
        /// </summary>
        private const string ClauseBelegzuordung = "Mandant = @Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID";

        /// <summary>
        /// Metadaten: Selektionsbedingung Beleg
        /// </summary>
        private const string ClauseBelegzuordungAndZuordnungsart = " AND Zuordnungsart = @Zuordnungsart";

        /// <summary>
        /// Metadaten: Selektionsbedingung Beleg
        /// </summary>
        private const string ClauseBelegzuordungAndPosId = " AND ReferenzBelPosID = @ReferenzBelPosID";

        /// <summary>
        /// Metadaten: Selektionsbedingung Beleg
        /// </summary>
        private const string ClauseAndIstGeloescht = " AND IstGeloescht = @IstGeloescht";

        /// <summary>
        /// Aktualisieren der Daten von TbAbaFaBelegeZusatzkostenItem
        /// </summary>
        /// <param name="man">Mandantenobjekt</param>
        /// <param name="item">Objekt vom Typ TbAbaFaBelegeZusatzkostenItem</param>
        public static void Upsert(Mandant man, FaBelegeZusatzkostenItem item)
        {
            var db = man.MainDevice;

            // An Id of 0 marks a new item. A fresh value is fetched from GetTan for this table and
            // client and written back into the item, so the caller sees it and the insert branch
            // of the batch receives it.
            if (item.Id == 0) item.Id = db.GetTan(Table, man.Id);

            // The batch first updates the row matched by ID and Mandant, and only when @@ROWCOUNT
            // is 0 inserts it; both parts bind their parameters from the item's properties.
            DapperTools.Execute(db, UpsertStatement, item);
        }

        /// <summary>
        /// Löschen der Einträge aus der Datenbanktabelle abaFaBelegeZusatzkosten für einen bestimmten Beleg
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="zuordnungsart">Zuordnungsart</param>
        public static void DeleteBelegZusatzkosten(Mandant man, ZkEnum.ZusatzkostenZuordnungsarten zuordnungsart, Erfassungsart belegErfassungsart, int belId, int belPosId, bool? istGeloescht)
        {
            var db = man.MainDevice;

            // Any Erfassungsart other than EK is stored under the reference type VK.
            string belNummernkreis = "VK";

            if (belegErfassungsart == Erfassungsart.EK)
            {
                belNummernkreis = "EK";
            }

            // A position of 0 means the whole document, because the position clause is then left
            // out. For example, belId 42 with belPosId 0 removes the rows of every position of
            // document 42 for the given assignment kind.
            int? iBelPosId = belPosId == 0 ? null : (int?)belPosId;

            string sql = DeleteStatementBelegzuordung;

            if (iBelPosId.HasValue)
                sql += ClauseBelegzuordungAndPosId;

            // Each appended fragment starts with " AND", so the optional position clause and this
            // mandatory one simply extend the base WHERE condition.
            sql += ClauseBelegzuordungAndZuordnungsart;

            short flagVal = 0;
            // A null value leaves the flag unfiltered; true filters on -1 and false on 0, the
            // values SetDeletedFlagBelegZusatzkosten tests and writes.
            if (istGeloescht.HasValue)
            {
                flagVal = (short) (istGeloescht.Value ? -1 : 0);
                sql += ClauseAndIstGeloescht;
            }
            
            // ReferenzBelPosID and IstGeloescht are always passed, even when their clause was not
            // appended and the SQL does not reference them.
            var param = new
                {Mandant = man.Id, Zuordnungsart = zuordnungsart, ReferenzTyp = belNummernkreis, ReferenzBelID = belId, ReferenzBelPosID = iBelPosId, IstGeloescht=flagVal};

            DapperTools.Execute(db, sql, param);
        }

        /// <summary>
        /// Marks rows instead of removing them: only rows with IstGeloescht = 0 are set to -1, so
        /// rows already marked stay unchanged. The reference type, position and assignment-kind
        /// filters match DeleteBelegZusatzkosten, but no flag filter can be chosen here.
        /// </summary>
        public static void SetDeletedFlagBelegZusatzkosten(Mandant man, ZkEnum.ZusatzkostenZuordnungsarten zuordnungsart, Erfassungsart belegErfassungsart, int belId, int belPosId)
        {
            var db = man.MainDevice;

            string belNummernkreis = "VK";

            if (belegErfassungsart == Erfassungsart.EK)
            {
                belNummernkreis = "EK";
            }

            int? iBelPosId = belPosId == 0 ? null : (int?) belPosId;

            // Starts from the flag update, whose own IstGeloescht=0 condition stays in force
            // alongside the appended fragments.
            string sql = SetDeleteFlagStatementBelegzuordung;

            if (iBelPosId.HasValue)
                sql += ClauseBelegzuordungAndPosId;

            sql += ClauseBelegzuordungAndZuordnungsart;

            var param = new
                {Mandant = man.Id, Zuordnungsart = zuordnungsart, ReferenzTyp = belNummernkreis, ReferenzBelID = belId, ReferenzBelPosID = iBelPosId};
            
            DapperTools.Execute(db, sql, param);
        }

        /// <summary>
        /// Einladen aller Einträge aus der Datenbanktabelle abaFaBelegeZusatzkosten für einen bestimmten Beleg
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="zuordnungsart">Zuordnungsart</param>
        /// <returns>Liste mit den Einträgen</returns>
        public static IList<FaBelegeZusatzkostenItem> GetBelegZusatzkosten(Mandant man, ZkEnum.ZusatzkostenZuordnungsarten zuordnungsart, Erfassungsart belegErfassungsart, int belId, int belPosId, bool? istGeloescht)
        {
            // Filters exactly as DeleteBelegZusatzkosten does, but appends the fragments to the
            // select text and returns the matching rows.
            var db = man.MainDevice;

            string belNummernkreis = "VK";

            if (belegErfassungsart == Erfassungsart.EK)
            {
                belNummernkreis = "EK";
            }

            int? iBelPosId = belPosId == 0 ? null : (int?)belPosId;

            string sql = SelectStatementBelegzuordung;

            if (iBelPosId.HasValue)
                sql += ClauseBelegzuordungAndPosId;

            sql += ClauseBelegzuordungAndZuordnungsart;

            short flagVal = 0;
            if (istGeloescht.HasValue)
            {
                // True selects rows marked as deleted (-1), false selects unmarked rows (0).
                flagVal = (short)(istGeloescht.Value ? -1 : 0);
                sql += ClauseAndIstGeloescht;
            }

            var param = new
                {Zuordnungsart = zuordnungsart, ReferenzTyp = belNummernkreis, ReferenzBelID = belId, Mandant = man.Id, ReferenzBelPosID = iBelPosId, IstGeloescht = flagVal};
            
            var items = new List<FaBelegeZusatzkostenItem>();

            items.AddRange(DapperTools.Query<FaBelegeZusatzkostenItem>(db, sql, param));

            // Sorting happens in memory. Because the filter already fixes ReferenzTyp and
            // ReferenzBelID, the effective order is by ReferenzBelPosId; for example, positions 3,
            // 1, 2 are returned as 1, 2, 3.
            items = items.OrderBy(p => p.ReferenzTyp).ThenBy(p => p.ReferenzBelId).ThenBy(p => p.ReferenzBelPosId).ToList();

            return items;
        }
    }
}
