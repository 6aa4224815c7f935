/*
 * Reads and writes rows of the batch cost table for one client, each call running on that client's
 * main database device. The SQL text is built once, when the class is first used, from the table
 * name and fixed WHERE clauses. Rows are found by ID, by article, variant and batch, or by the
 * document they are assigned to. Save inserts or updates depending on whether the item already has
 * an ID.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using belnetor.Chargenkosten.Entities;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.Data
{
    public static class ChargenKostenDataItemData
    {
        #region Fields 

        private const string Table = ChargenkostenKonstanten.TabellenNamen.ChargenKosten;
        private const string Clause = "ID = @ID";
        private const string ClauseArtikelCharge = "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Charge = @Charge";
        private const string ClauseBelegzuordung = "Mandant = @Mandant AND ReferenzTyp = @ReferenzTyp AND ReferenzBelID = @ReferenzBelID";
        private const string ClauseBelegzuordungAndZuordnungsart = " AND Zuordnungsart = @Zuordnungsart";
        private const string ClauseBelegzuordungAndPosId = " AND ReferenzBelPosID = @ReferenzBelPosID";

        /// <summary>
        /// Built from a throwaway item instance; "ID,Timestamp" is passed as the last argument, and
        /// Insert reads ID back through SCOPE_IDENTITY.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ChargenKostenDataItem(), Table, null, "ID,Timestamp");
        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ChargenKostenDataItem(), Table, Clause);
        private static readonly string SelectStatementArtikelCharge = SqlBuilder.GetSqlSelectString(new ChargenKostenDataItem(), Table, ClauseArtikelCharge);
        private static readonly string SelectStatementBelegzuordung = SqlBuilder.GetSqlSelectString(new ChargenKostenDataItem(), Table, ClauseBelegzuordung);
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ChargenKostenDataItem(), Table, Clause, "ID,Timestamp");
        /// <summary>
        /// The clause is the end of this statement, so Delete can add further " AND ..." conditions
        /// straight onto it.
        /// </summary>
        private static readonly string DeleteStatement = $"DELETE FROM {Table} WHERE {Clause}";
        private static readonly string DeleteStatementBelegzuordung = $"DELETE FROM {Table} WHERE {ClauseBelegzuordung}";

        #endregion

        #region Methods       

        /// <summary>
        /// Looks up a single row by its ID and returns the first match, or the default value when
        /// no row has that ID.
        /// </summary>
        public static ChargenKostenDataItem Get(Mandant man, int id)
        {
            var res = man.MainDevice.QueryFirstOrDefault<ChargenKostenDataItem>(SelectStatement, new { ID = id });

            return res;
        }

        public static IList<ChargenKostenDataItem> GetList(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            var sql = SelectStatementArtikelCharge;
            var param = new { Mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Charge = charge };

            var res = new List<ChargenKostenDataItem>();
            res.AddRange(man.MainDevice.Query<ChargenKostenDataItem>(sql, param));

            // Every row already matches all three keys, so this sort can only reorder rows whose
            // values the database treated as equal. OrderBy is stable, so those rows keep the
            // order the query returned them in.
            res = res.OrderBy(p => p.Artikelnummer).ThenBy(p => p.AuspraegungId).ThenBy(p => p.Charge).ToList();

            return res;
        }

        public static IList<ChargenKostenDataItem> GetList(Mandant man, int? zuordnungsart, string referenzTyp, int referenzBelId, int? referenzBelPosId = null)
        {
            var sql = SelectStatementBelegzuordung;
            if (referenzBelPosId != null)
                sql += ClauseBelegzuordungAndPosId;
            if (zuordnungsart != null)
                sql += ClauseBelegzuordungAndZuordnungsart;

            var param = new { Mandant = man.Id, Zuordnungsart = zuordnungsart, ReferenzTyp = referenzTyp, ReferenzBelID = referenzBelId, ReferenzBelPosId = referenzBelPosId };

            var res = new List<ChargenKostenDataItem>();
            res.AddRange(man.MainDevice.Query<ChargenKostenDataItem>(sql, param));

            res = res.OrderBy(p => p.ReferenzTyp).ThenBy(p => p.ReferenzBelId).ThenBy(p => p.ReferenzBelPosId).ToList();

            return res;
        }

        public static void Insert(Mandant man, ChargenKostenDataItem item)
        {
            // Runs the insert and then SELECT SCOPE_IDENTITY() in one batch, and writes the new
            // identity into item.Id, so a later Save on the same item updates it.
            item.Id = man.MainDevice.ExecuteScalar<int>(InsertStatement + $"; SELECT SCOPE_IDENTITY();", item);
        }

        public static void Delete(Mandant man, ChargenKostenDataItem item)
        {
            Delete(man, item.Id);
        }

        public static void Delete(Mandant man, int id)
        {
            var param = new { ID = id };
            man.MainDevice.Execute(DeleteStatement, param);
        }

        /// <summary>
        /// Uses the same optional filters as the matching GetList, so that call shows which rows
        /// this one removes. With both optional arguments null, it deletes every row assigned to
        /// that document for this client.
        /// </summary>
        public static void Delete(Mandant man, int? zuordnungsart, string referenzTyp, int referenzBelId, int? referenzBelPosId = null)
        {
            var sql = DeleteStatementBelegzuordung;
            if (referenzBelPosId != null)
                sql += ClauseBelegzuordungAndPosId;
            if (zuordnungsart != null)
                sql += ClauseBelegzuordungAndZuordnungsart;

            var p = new { Mandant = man.Id, Zuordnungsart = zuordnungsart, ReferenzTyp = referenzTyp, ReferenzBelID = referenzBelId, ReferenzBelPosId = referenzBelPosId };
            man.MainDevice.Execute(sql, p);
        }

        public static void Update(Mandant man, ChargenKostenDataItem item)
        {
            man.MainDevice.Execute(UpdateStatement, item);
        }

        /// <summary>
        /// An Id of 0 marks an item that has not been stored yet. Any other value is treated as an
        /// existing row and goes through Update by ID.
        /// </summary>
        public static void Save(Mandant man, ChargenKostenDataItem item)
        {
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }
        #endregion

    }
}
