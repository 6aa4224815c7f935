/*
 * Reads and writes rows of the abaZusatzkostenKontoArtikel table through the Mandant's main
 * device, passing parameter objects whose property names match the @ placeholders in the SQL. Get
 * loads one row by ID, and GetKontoArtikelList loads the rows for one ZusatzkostenKontoID,
 * narrowed by optional criteria. Save calls Insert for an item whose Id is 0 and Update otherwise.
 * Insert writes the new identity back into the item, so a later Save of the same object updates
 * it, and both writes clear Dirty once the statement has run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenKontoArtikelItemData
    {
        private const String Table = "abaZusatzkostenKontoArtikel";
        private const String Clause = "ID = @ID";
        /// <summary>
        /// These static statements are built once, when the class is first used, from a fresh
        /// entity instance, and are then reused by every call.
        /// </summary>
        private static readonly String InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenKontoArtikelItem(), Table, null, "ID");
        private static readonly String SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenKontoArtikelItem(), Table, Clause);
        /// <summary>
        /// This is the base filter for the list query: the same Mandant, Aktiv equal to -1 and the
        /// given account. The three AND fragments below are appended only when their argument is
        /// given. A '*' in Kreditor or Artikelnummer lets that row match any value.
        /// </summary>
        private const String ClauseKontoArtikelList = "Mandant = @Mandant AND Aktiv = -1 AND ZusatzkostenKontoID = @ZusatzkostenKontoID";
        private const string ClauseAndKostenart = " AND Kostenart = @Kostenart";
        private const string ClauseAndKreditor = " AND ((Kreditor = @Kreditor) OR (Kreditor = '*'))";
        private const string ClauseAndArtikelnummer = " AND ((Artikelnummer = @Artikelnummer) OR (Artikelnummer = '*'))";
        private static readonly String SelectStatementKontoArtikelList = SqlBuilder.GetSqlSelectString(new ZusatzkostenKontoArtikelItem(), Table, ClauseKontoArtikelList);
        private static readonly String UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenKontoArtikelItem(), Table, Clause, "ID", false);
        private static readonly String DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";

        public static ZusatzkostenKontoArtikelItem Get(Mandant man, int id)
        {
            var parameters = new { ID = id };
            var item = GenericDeviceDapper.QueryFirstOrDefault<ZusatzkostenKontoArtikelItem>(man.MainDevice, SelectStatement, parameters);

            return item;
        }

        /// <summary>
        /// For example, kostenart "F", a blank kreditor and artikelnummer "4711" append only the
        /// Kostenart and Artikelnummer fragments. Rows with any Kreditor then qualify, as long as
        /// their Artikelnummer is "4711" or '*'. All five values are always passed as parameters,
        /// even those whose fragment was left out.
        /// </summary>
        public static IList<ZusatzkostenKontoArtikelItem> GetKontoArtikelList(Mandant man, short mandantId, int zusatzkostenKontoId, string artikelnummer, string kostenart, string kreditor)
        {
            var sql = SelectStatementKontoArtikelList;
            if (!String.IsNullOrWhiteSpace(kostenart)) sql += ClauseAndKostenart;
            if (!String.IsNullOrWhiteSpace(kreditor)) sql += ClauseAndKreditor;
            if (!String.IsNullOrWhiteSpace(artikelnummer)) sql += ClauseAndArtikelnummer;
            var parameters = new { Mandant = mandantId, ZusatzkostenKontoID = zusatzkostenKontoId, Kostenart = kostenart, Kreditor = kreditor, Artikelnummer = artikelnummer };
            var items = new List<ZusatzkostenKontoArtikelItem>();
            items.AddRange(GenericDeviceDapper.Query<ZusatzkostenKontoArtikelItem>(man.MainDevice, sql, parameters));
            // The rows are sorted in memory, first by ZusatzkostenKontoId and then by Kostenart,
            // so the order in which the database returns them is not relied on.
            items = items.OrderBy(p => p.ZusatzkostenKontoId).ThenBy(p => p.Kostenart).ToList();
            return items;
        }

        public static void Insert(Mandant man, ZusatzkostenKontoArtikelItem item)
        {
            // SCOPE_IDENTITY returns the identity that this INSERT generated in the same batch,
            // and it becomes item.Id.
            item.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
            item.Dirty = false;
        }

        public static void Delete(Mandant man, ZusatzkostenKontoArtikelItem item)
        {
            Delete(man, item.Id);
        }

        public static void Delete(Mandant man, int id)
        {
            var parameters = new { ID = id };
            GenericDeviceDapper.Execute(man.MainDevice, DeleteStatement, parameters);


        }

        public static void Update(Mandant man, ZusatzkostenKontoArtikelItem item)
        {

            GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
           

            item.Dirty = false;
        }

        public static void Save(Mandant man, ZusatzkostenKontoArtikelItem item)
        {
            // An Id of 0 means the item is not yet stored. Any other value is updated in place, so
            // an item that has a nonzero Id is never inserted.
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }
    }
}
