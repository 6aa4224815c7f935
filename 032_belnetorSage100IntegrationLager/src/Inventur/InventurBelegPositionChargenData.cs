/*
 * Reads, upserts and deletes charge rows of inventory count-document positions for one client.
 * InventurTableMode picks either the current table or the history table. Get and Delete choose
 * their where-clause the same way: a non-blank charge narrows the match to one position and
 * charge, and a blank one matches the whole count list of the client. Save keys its statement on
 * the six-column full key. Every method resolves the table name first, so InventurTableMode.None
 * throws before any SQL runs.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;

namespace belnetor.Sage100.Integration.Lager.Inventur
{
    public static class InventurBelegPositionChargenData
    {
        /// <summary>
        /// Used when the charge is blank. Position is still passed as a parameter but is not
        /// referenced, so every row of the count list matches.
        /// </summary>
        private const string _clause = @"Mandant = @Mandant and ZaehllisteID = @ZaehllisteID";
        private const string _clauseCharge = @"Mandant = @Mandant and ZaehllisteID = @ZaehllisteID and Position = @Position and Charge = @Charge";
        private const string _clauseFullKey = @"Mandant = @Mandant and ZaehllisteID = @ZaehllisteID and Position = @Position and Charge = @Charge and BestandsID = @BestandsID and IVBestandsID = @IVBestandsID";
        public static IEnumerable<InventurBelegPositionChargeItem> Get(Mandant mandant, int zaehllisteId,int position, string charge, InventurTableMode tableMode)
        {
            // The readuncommitted hint reads without shared locks, so rows written by uncommitted
            // transactions can be returned.
            var sql = $@"select * from {GetInventurTable(tableMode)} with (readuncommitted) where {(!string.IsNullOrWhiteSpace(charge) ? _clauseCharge : _clause)}";
            var list = (mandant.MainDevice).Query<InventurBelegPositionChargeItem>(sql, new
            {
                Mandant = mandant.Id,
                ZaehllisteID = zaehllisteId,
                Position = position,
                Charge = charge
            });

            return list;
        }

        public static void Save ( Mandant mandant, InventurBelegPositionChargeItem item, InventurTableMode tableMode)
        {
            // The item is the parameter object at execution, so its properties must supply all six
            // key values named in _clauseFullKey.
            var sql = SqlBuilder.GetSqlUpsertString<InventurBelegPositionChargeItem>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), GetInventurTable(tableMode), _clauseFullKey, null, null, true);

            mandant.MainDevice.Execute(sql, item);
        }

        public static void Delete(Mandant mandant, int zaehllisteId, int position, string charge, InventurTableMode tableMode)
        {
            // With a blank charge this removes every row of the count list for the client,
            // whatever position is passed.
            var sql = $@"delete from {GetInventurTable(tableMode)} where {(!string.IsNullOrWhiteSpace(charge) ? _clauseCharge : _clause)}";

            mandant.MainDevice.Execute(sql, new
            {
                Mandant = mandant.Id,
                ZaehllisteID = zaehllisteId,
                Position = position,
                Charge = charge
            });
        }
        private static string GetInventurTable(InventurTableMode tableMode)
        {
            switch (tableMode)
            {
                case InventurTableMode.None:
                    throw new OfficeLineException(25020, "Keine Tabelle für Inventur angegeben.");
                case InventurTableMode.Standard:
                    return "KHKIVBelegePositionenChargen";
                case InventurTableMode.Historie:
                    return "KHKIVBelegePosChargenHistorie";
            }
            // Reached only by enum values other than the three handled above; these fall back to
            // the standard table.
            return "KHKIVBelegePositionenChargen";
        }
    }
}
