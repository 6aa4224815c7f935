/*
 * Reads and writes rows of the abaZusatzkostenKreditorZonenPreislisten table and copies one price
 * list into a new one. CopyPreisliste loads the source with Get, builds a new item from selected
 * fields and stores it with Insert to obtain its identity. It then passes the old and new IDs to
 * ZusatzkostenKreditorZonenPreislistenPosItemData.CopyPreislistenPosItems. Save inserts when Id is
 * 0 and updates otherwise, and both writes clear Dirty.
 */
using System;
using System.Data.SqlClient;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ZusatzkostenKreditorZonenPreislistenItemData
    {
        private const String Table = "abaZusatzkostenKreditorZonenPreislisten";
        private const String Clause = "ID = @ID";
        private static readonly String InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenKreditorZonenPreislistenItem(), Table, null, "ID");
        private static readonly String SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenKreditorZonenPreislistenItem(), Table, Clause);
        private static readonly String UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenKreditorZonenPreislistenItem(), Table, Clause, "ID", false);
        private static readonly String DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";

        public static ZusatzkostenKreditorZonenPreislistenItem Get(Mandant man, int id)
        {
            var parameters = new { ID = id };
            var item = GenericDeviceDapper.QueryFirstOrDefault<ZusatzkostenKreditorZonenPreislistenItem>(man.MainDevice, SelectStatement, parameters);
           
            return item;
        }

        public static void Insert(Mandant man, ZusatzkostenKreditorZonenPreislistenItem item)
        {
            // SCOPE_IDENTITY returns the identity created by this INSERT, and CopyPreisliste
            // relies on finding it in item.Id right after this call.
            item.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
            item.Dirty = false;
        }

        public static void Delete(Mandant man, ZusatzkostenKreditorZonenPreislistenItem item)
        {
            Delete(man, item.Id);
        }

        public static void Delete(Mandant man, int id)
        {
            var parameters = new { ID = id };
            GenericDeviceDapper.Execute(man.MainDevice, DeleteStatement, parameters);
        }

        public static void Update(Mandant man, ZusatzkostenKreditorZonenPreislistenItem item)
        {
            GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
            item.Dirty = false;
        }

        public static void Save(Mandant man, ZusatzkostenKreditorZonenPreislistenItem item)
        {
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }

        /// <summary>
        /// Returns the new list's ID, or 0 when no row has the given id. Only ZonenId, Gruppe, Memo
        /// and Preiseinheit are taken from the source. Bezeichnung comes from bezeichnungNeu, and
        /// the remaining fields keep the values Initialize set.
        /// </summary>
        public static Int32 CopyPreisliste(Mandant man, int id, String bezeichnungNeu)
        {
            try
            {
                var origItem = Get(man, id);
                if (origItem == null) return 0;

                var item = new ZusatzkostenKreditorZonenPreislistenItem();
                item.Initialize(man.Id);
                item.ZonenId = origItem.ZonenId;
                item.Bezeichnung = bezeichnungNeu;
                item.Gruppe = origItem.Gruppe;
                // GueltigVon becomes the later of the source's start and today. A source valid
                // from a future date keeps that date, while one that started in the past starts
                // today. Compare also looks at the time of day, so a source dated today with a
                // nonzero time keeps its own value.
                if (DateTime.Compare(origItem.GueltigVon, DateTime.Today) > 0)
                    item.GueltigVon = origItem.GueltigVon;
                else
                    item.GueltigVon = DateTime.Today;
                item.Memo = origItem.Memo;
                item.Preiseinheit = origItem.Preiseinheit;

                Insert(man, item);

                int neuePreislistenID = item.Id;

                // This runs only after Insert, because the position copy needs the new ID.
                ZusatzkostenKreditorZonenPreislistenPosItemData.CopyPreislistenPosItems(man, id, neuePreislistenID);


                return neuePreislistenID;
            }
            catch (Exception e)
            {
                // The exception is logged and then rethrown with throw;, which keeps its stack
                // trace for the caller.
                TraceLog.LogException(e);
                throw;
            }
        }
    }
}
