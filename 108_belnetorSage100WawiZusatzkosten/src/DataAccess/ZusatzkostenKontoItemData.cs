/*
 * Reads and writes rows of the abaZusatzkostenKonto table through the Mandant's main device, using
 * statements built once per class. GetZusatzkostenKontoList returns the active rows of one Mandant
 * that match an account group and an account, where '*' in either column matches any value. Save
 * inserts an item whose Id is 0 and takes the new identity into Id, and it updates the item
 * otherwise. Both write paths clear Dirty.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenKontoItemData
    {
        private const String Table = "abaZusatzkostenKonto";
        private const String Clause = "ID = @ID";
        private static readonly String InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenKontoItem(), Table, null, "ID");
        private static readonly String SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenKontoItem(), Table, Clause);
        /// <summary>
        /// Both conditions always apply. With ktoGruppe "A" and kto "1000", a row qualifies when
        /// KtoGruppe is "A" or '*' and Kto is "1000" or '*'. A null argument compares equal to
        /// nothing, so only '*' rows pass that condition.
        /// </summary>
        private const String ClauseKontoList = "Mandant = @Mandant AND Aktiv = -1 AND ((KtoGruppe = @KtoGruppe) OR (KtoGruppe = '*')) AND ((Kto = @Konto) OR (Kto = '*'))";
        private static readonly String SelectStatementKontoList = SqlBuilder.GetSqlSelectString(new ZusatzkostenKontoItem(), Table, ClauseKontoList);
        private static readonly String UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenKontoItem(), Table, Clause, "ID", false);
        private static readonly String DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";

        public static ZusatzkostenKontoItem Get(Mandant man, int id)
        {
            var parameters = new { ID = id };
            var item = GenericDeviceDapper.QueryFirstOrDefault<ZusatzkostenKontoItem>(man.MainDevice, SelectStatement, parameters);

            return item;
        }

        public static IList<ZusatzkostenKontoItem> GetZusatzkostenKontoList(Mandant man, short mandantId, string ktoGruppe, string kto)
        {
            var sql = SelectStatementKontoList;
            var parameters = new { Mandant = mandantId, KtoGruppe = ktoGruppe, Konto = kto };
            var items = new List<ZusatzkostenKontoItem>();
            // The rows keep the order the database returns them in, because no sort is applied
            // here.
            items.AddRange(GenericDeviceDapper.Query<ZusatzkostenKontoItem>(man.MainDevice, sql, parameters));
            return items;
        }



        public static void Insert(Mandant man, ZusatzkostenKontoItem item)
        {
            // The identity from SCOPE_IDENTITY becomes item.Id, so Save updates this item from now
            // on.
            item.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
            item.Dirty = false;
        }

        public static void Delete(Mandant man, ZusatzkostenKontoItem item)
        {
            Delete(man, item.Id);
        }

        public static void Delete(Mandant man, int id)
        {
            var parameters = new { ID = id };
            // The DELETE affects no row when the ID does not exist.
            GenericDeviceDapper.Execute(man.MainDevice, DeleteStatement, parameters);
        }

        public static void Update(Mandant man, ZusatzkostenKontoItem item)
        {
            GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
            item.Dirty = false;
        }

        public static void Save(Mandant man, ZusatzkostenKontoItem item)
        {
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }
    }
}
