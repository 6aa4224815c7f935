/*
 * Reads and deletes pallet data for inventory count lists (Zaehllisten) in the database of one
 * Mandant, using the Mandant's main device for every query. GetInventurePositionenMitPalette finds
 * the unposted count-list positions that a given pallet is recorded on. GetEntnamePalettenKeys
 * gathers in-stock pallets on the places of a count list. It combines pallets already recorded for
 * that list with pallets on those places that the list does not mention yet. The two delete
 * methods remove pallet rows for one list, or for lists whose header no longer exists.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Text;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class PalettenDataInventur
    {
        /// <summary>
        /// One count-list position that carries a pallet, filled from the columns that
        /// GetInventurePositionenMitPalette selects under the same names.
        /// </summary>
        internal class IVBelPosReference
        {
            public int ZaehllisteId { get; set; }
            public int Position { get; set; }
            public string Artikelnummer { get; set; }
            public int AuspraegungId { get; set; }
            public int PlatzId { get; set; }

            /// <summary>
            /// Identifies a position by list and position only, e.g. ZaehllisteId 12 and Position 3
            /// give "12:3".
            /// </summary>
            public string PosKey => $"{this.ZaehllisteId}:{this.Position}";

            /// <summary>
            /// Inverse of PosKey that fills only ZaehllisteId and Position, leaving the other
            /// properties at their defaults. Parts after a second colon are ignored, so "12:3:7"
            /// yields 12 and 3.
            /// </summary>
            public static IVBelPosReference FromString(string key)
            {
                try
                {
                    var res = key.Split(':');
                    return new IVBelPosReference()
                    {
                        ZaehllisteId = int.Parse(res[0]),
                        Position = int.Parse(res[1])
                    };
                }
                catch (Exception)
                {
                    // Any failure becomes an ArgumentException, and the caught exception is not
                    // kept. This covers a null key, a key without a colon such as "12", and
                    // non-numeric parts.
                    throw new ArgumentException($"IVBelPosReference.FromString Invalid Key '{key}'");
                }
            }
        }

        internal static IEnumerable<IVBelPosReference> 
            GetInventurePositionenMitPalette(Mandant man, long versandeinheit, short belegjahr)
        {
            // Only positions of count lists with IstVerbucht = 0 match. The position is taken from
            // abaIVPaletten and joined to KHKIVBelegePositionen to add article, variant and place.
            var sql = @"SELECT p.ZaehllisteId, p.Position, ip.Artikelnummer, ip.AuspraegungId, ip.PlatzId " +
                "FROM abaIVPaletten p WITH (READUNCOMMITTED) " +
                " inner join KHKIVBelege i WITH (READUNCOMMITTED) on i.Mandant = p.Mandant and i.ZaehllisteId = p.ZaehllisteId " +
                "inner join KHKIVBelegePositionen ip WITH (READUNCOMMITTED) on ip.Mandant = i.Mandant and ip.ZaehllisteId = i.ZaehllisteId and ip.Position = p.Position " +
                "WHERE p.Mandant = @manId and i.IstVerbucht = 0 and p.Versandeinheit = @versandeinheit and p.BelegJahr = @belegjahr";

            return man.MainDevice.Query<IVBelPosReference>(sql,
                new { manId = man.Id, versandeinheit, belegjahr });
        }

        /// <summary>
        /// Holt alle Versandeinheiten deren Plätze in der Premierung/Inventur verwendet werden NichtEntnahmepaletten
        /// </summary>
        public static IEnumerable<PaletteKey> GetEntnamePalettenKeys(Mandant man, int zaehllisteId, InventurTyp inventurTyp)
        {
            // Chooses the table that defines the list's places: abaMdeIVLagerplaetze if it exists
            // in the current connection and transaction, otherwise KHKIVBelegePositionen.
            var table = DataSchemaHelper.ObjectExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "abaMdeIVLagerplaetze") ? "abaMdeIVLagerplaetze" : "KHKIVBelegePositionen"; // sonst alle Paletten (auch MDE Output) wegen "IVLagerplaetze"
            // For a Stichtag inventory, KHKIVBelegePositionen is used even when
            // abaMdeIVLagerplaetze exists.
            if (inventurTyp == InventurTyp.Stichtag) table = "KHKIVBelegePositionen"; // bei Inventur sind alle Plätze möglich

            var sb = new StringBuilder();
            // The first query returns pallets that have an abaIVPaletten row for this list, are in
            // stock (IstInBestand = -1) and sit on a place the chosen table lists for the same
            // list.
            sb.Append("SELECT DISTINCT abaIVPaletten.Versandeinheit, abaIVPaletten.BelegJahr");
            sb.Append(" FROM abaIVPaletten WITH (ReadUncommitted)");
            sb.Append(" INNER JOIN abaPaletten");
            sb.Append("  ON (abaPaletten.Mandant = abaIVPaletten.Mandant) AND (abaPaletten.Versandeinheit = abaIVPaletten.Versandeinheit) AND (abaPaletten.BelegJahr = abaIVPaletten.BelegJahr)");
            sb.Append(" INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)");
            sb.Append("  ON (ELBELORLagerplaetze.Mandant = abaIVPaletten.Mandant) AND (ELBELORLagerplaetze.PlatzID = abaIVPaletten.LagerplatzID)");
            sb.Append(" INNER JOIN $table$ WITH (ReadUncommitted)");
            sb.Append("  ON ($table$.Mandant = ELBELORLagerplaetze.Mandant) AND ($table$.PlatzID = ELBELORLagerplaetze.PlatzID)");
            sb.Append("  AND ($table$.ZaehllisteID = abaIVPaletten.ZaehllisteID)");
            sb.Append(" WHERE (abaIVPaletten.Mandant = @Mandant) AND ($table$.ZaehllisteID = @ZaehllisteID)");
            sb.Append("  AND (abaPaletten.IstInBestand = -1)");
            // For a Permanent inventory, a pallet only counts if it holds a non-zero base quantity
            // of an article and variant that occurs among the list's positions.
            if (inventurTyp == InventurTyp.Permanent)
            {
                sb.Append(" AND EXISTS(");
                sb.Append("  SELECT 1 FROM abaPalettenPos tPPos WITH (ReadUncommitted)");
                sb.Append("   INNER JOIN KHKIVBelegePositionen WITH (ReadUncommitted)");
                sb.Append("    ON KHKIVBelegePositionen.Mandant = @Mandant");
                sb.Append("    AND KHKIVBelegePositionen.ZaehllisteID = @ZaehllisteID");
                sb.Append("    AND KHKIVBelegePositionen.Artikelnummer = tPPos.Artikelnummer");
                sb.Append("    AND KHKIVBelegePositionen.AuspraegungID = tPPos.AuspraegungID");
                sb.Append("    WHERE tPPos.Mandant = abaPaletten.Mandant");
                sb.Append("    AND tPPos.Versandeinheit = abaPaletten.Versandeinheit");
                sb.Append("    AND tPPos.Belegjahr = abaPaletten.Belegjahr");
                sb.Append("    AND tPPos.MengeBasis <> 0");
                sb.Append(")");
            }
            // $table$ is replaced only after all parts are appended, including the EXISTS block.
            // The table name is always one of the two fixed names chosen above.
            sb.Replace("$table$", table);

            var cmdResult = man.MainDevice.Query<PaletteKey>(sb.ToString(), new 
            {
                Mandant = man.Id,
                ZaehllisteID = zaehllisteId
            }).ToList();

            // noch Palette vor Inventur ohne Istbestand buchen -> z.B. Retouren
            sb.Length = 0;
            // The second query reuses the emptied builder. It uses the pallet's own LagerplatzID
            // and excludes every pallet that already has an abaIVPaletten row for this list, so
            // its keys cannot overlap those of the first query.
            sb.Append("SELECT DISTINCT abaPaletten.Versandeinheit, abaPaletten.BelegJahr");
            sb.Append(" FROM abaPaletten WITH (ReadUncommitted)");
            sb.Append(" INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)");
            sb.Append("  ON (ELBELORLagerplaetze.Mandant = abaPaletten.Mandant) AND (ELBELORLagerplaetze.PlatzID = abaPaletten.LagerplatzID)");
            sb.Append(" INNER JOIN $table$ WITH (ReadUncommitted)");
            sb.Append("  ON ($table$.Mandant = ELBELORLagerplaetze.Mandant) AND ($table$.PlatzID = ELBELORLagerplaetze.PlatzID)");
            sb.Append(" WHERE (abaPaletten.Mandant = @Mandant) AND ($table$.ZaehllisteID = @ZaehllisteID)");
            sb.Append("  AND (abaPaletten.IstInBestand = -1)");
            sb.Append(" AND NOT EXISTS(");
            sb.Append("     SELECT abaIVPaletten.Versandeinheit FROM abaIVPaletten");
            sb.Append("     WHERE (abaIVPaletten.Mandant = abaPaletten.Mandant)");
            sb.Append("     AND (abaIVPaletten.Versandeinheit = abaPaletten.Versandeinheit)");
            sb.Append("     AND (abaIVPaletten.BelegJahr = abaPaletten.BelegJahr)");
            sb.Append("     AND (abaIVPaletten.ZaehllisteID = $table$.ZaehllisteID)");
            sb.Append(" )");
            if (inventurTyp == InventurTyp.Permanent)
            {
                sb.Append(" AND EXISTS(");
                sb.Append("  SELECT 1 FROM abaPalettenPos tPPos WITH (ReadUncommitted)");
                sb.Append("   INNER JOIN KHKIVBelegePositionen WITH (ReadUncommitted)");
                sb.Append("    ON KHKIVBelegePositionen.Mandant = @Mandant");
                sb.Append("    AND KHKIVBelegePositionen.ZaehllisteID = @ZaehllisteID");
                sb.Append("    AND KHKIVBelegePositionen.Artikelnummer = tPPos.Artikelnummer");
                sb.Append("    AND KHKIVBelegePositionen.AuspraegungID = tPPos.AuspraegungID");
                sb.Append("    WHERE tPPos.Mandant = abaPaletten.Mandant");
                sb.Append("    AND tPPos.Versandeinheit = abaPaletten.Versandeinheit");
                sb.Append("    AND tPPos.Belegjahr = abaPaletten.Belegjahr");
                sb.Append("    AND tPPos.MengeBasis <> 0");
                sb.Append(")");
            }
            sb.Replace("$table$", table);

            // Both results are materialized and joined into one list. DISTINCT applies within each
            // query only, which is enough because the two sets do not overlap.
            cmdResult.AddRange(man.MainDevice.Query<PaletteKey>(sb.ToString(), new
            {
                Mandant = man.Id,
                ZaehllisteID = zaehllisteId
            }).ToList());

            return cmdResult;
        }

        /// <summary>
        /// Runs in the main device's current connection and transaction, so the delete takes part
        /// in whatever transaction is open.
        /// </summary>
        public static void DeleteInventur(Mandant mandant, int zaehllisteId) => 
            PaletteDataInventur.Delete(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, zaehllisteId);

        public static void DeleteNotExistingInventur(Mandant mandant)
        {
            // Removes the Mandant's abaIVPaletten rows whose ZaehllisteId has no header row in
            // KHKIVBelege any more. Rows of lists that still exist are kept, whether posted or
            // not.
            string sql = @"delete from abaIVPaletten where Mandant = @Mandant and not exists (select 1 from KHKIVBelege ib with (readuncommitted) where ib.Mandant = abaIVPaletten.Mandant 
                and ib.ZaehllisteId = abaIVPaletten.ZaehllisteId)";
            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id });
        }
    }
}
