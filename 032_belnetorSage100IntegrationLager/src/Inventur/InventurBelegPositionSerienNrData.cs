/*
 * Reads, upserts and deletes serial-number rows of inventory count-document positions, in the
 * current or the history table chosen by InventurTableMode. A non-blank serial number makes Get
 * and Delete match through the full key, that is client, list, position and serial number. A blank
 * one matches every row of the count list for the client. Save keys on the same four-column full
 * key, and InventurTableMode.None throws error 25020 before any SQL is built.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;

namespace belnetor.Sage100.Integration.Lager.Inventur
{
    public static class InventurBelegPositionSerienNrData
    {
        private const string _clause = @"Mandant = @Mandant and ZaehllisteID = @ZaehllisteID";
        private const string _clauseFullKey = @"Mandant = @Mandant and ZaehllisteID = @ZaehllisteID and Position = @Position and Seriennummer = @Seriennummer";
        public static IEnumerable<InventurBelegPositionSerienNrItem> Get(Mandant mandant, int zaehllisteId,int position, string seriennummer, InventurTableMode tableMode)
        {
            // Unlike the charge variant, the full key itself serves as the narrow filter. The
            // readuncommitted hint can return rows from uncommitted transactions.
            var sql = $@"select * from {GetInventurTable(tableMode)} with (readuncommitted) where {(!string.IsNullOrWhiteSpace(seriennummer) ? _clauseFullKey : _clause)}";
            var list = (mandant.MainDevice).Query<InventurBelegPositionSerienNrItem>(sql, new
            {
                Mandant = mandant.Id,
                ZaehllisteID = zaehllisteId,
                Position = position,
                Seriennummer = seriennummer
            });

            return list;
        }

        public static void Save ( Mandant mandant, InventurBelegPositionSerienNrItem item, InventurTableMode tableMode)
        {
            // The item is the parameter object, so its Mandant, ZaehllisteID, Position and
            // Seriennummer values decide which row the statement matches.
            var sql = SqlBuilder.GetSqlUpsertString<InventurBelegPositionSerienNrItem>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), GetInventurTable(tableMode), _clauseFullKey, null, null, true);

            mandant.MainDevice.Execute(sql, item);
        }

        public static void Delete(Mandant mandant, int zaehllisteId, int position, string seriennummer, InventurTableMode tableMode)
        {
            // With a blank serial number the position is ignored and all rows of the count list
            // for the client are deleted.
            var sql = $@"delete from {GetInventurTable(tableMode)} where {(!string.IsNullOrWhiteSpace(seriennummer) ? _clauseFullKey : _clause)}";

            mandant.MainDevice.Execute(sql, new
            {
                Mandant = mandant.Id,
                ZaehllisteID = zaehllisteId,
                Position = position,
                Seriennummer = seriennummer
            });
        }

        private static string GetInventurTable(InventurTableMode tableMode)
        {
            switch (tableMode)
            {
                case InventurTableMode.None:
                    throw new OfficeLineException(25020, "Keine Tabelle für Inventur angegeben.");
                case InventurTableMode.Standard:
                    return "KHKIVBelegePositionenSerienNr";
                case InventurTableMode.Historie:
                    return "KHKIVBelegePosSerienNrHistorie";
            }
            // Reached only by enum values other than the three handled above; these use the
            // standard table.
            return "KHKIVBelegePositionenSerienNr";
        }
    }
}
