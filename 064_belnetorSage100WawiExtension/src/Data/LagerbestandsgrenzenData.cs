/*
 * Data access for stock-limit rows per article variant and storage place. GetTemplate builds a
 * SELECT over articles, variants, storage locations and storage places, adding a WHERE condition
 * only for each bound given, and returns candidate rows. ExecuteInsert adds each candidate unless
 * an equal row already exists, and ExecuteDelete removes one row by ID. All three run through the
 * Mandant's main device.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using belnetor.Sage100.Wawi.Extension.Entities;
using Dapper;
using belnetor.Sage100.Integration;

namespace belnetor.Sage100.Wawi.Extension.Data
{  
    public static class LagerbestandsgrenzenData
    {
        /// <summary>
        /// The existence check wraps the nullable key columns in isnull, so a null Standort in the
        /// table equals a null parameter; a plain comparison with NULL is never true and would let
        /// duplicates through. PlatzID uses 0 as its substitute.
        /// </summary>
        public static void ExecuteInsert(Mandant mandant, List<LagerbestandsgrenzenItem> list)
        {
            try
            {
                string sql = "IF NOT EXISTS(SELECT 1 FROM abaLagerplatzBestandsgrenzen WHERE " +
                                "abaLagerplatzbestandsGrenzen.Mandant = @mandant AND " +
                                "isnull(abaLagerplatzbestandsGrenzen.Standort,'') = isnull(@standort,'') AND " +  
                                "isnull(abaLagerplatzbestandsGrenzen.Kommissionierzone,'') = isnull(@kommissionierzone,'') AND " +
                                "isnull(abaLagerplatzbestandsGrenzen.Lagerkennung,'') = isnull(@lagerkennung,'') AND " +
                                "isnull(abaLagerplatzbestandsGrenzen.PlatzID,0) = isnull(@platzID,0) AND " +
                                "abaLagerplatzbestandsGrenzen.Artikelnummer = @artikelnummer AND " +
                                "abaLagerplatzbestandsGrenzen.AuspraegungID = @auspraegungID) " +
                                "BEGIN " +
                                "INSERT INTO abaLagerplatzBestandsgrenzen(Mandant, Standort, Kommissionierzone, Lagerkennung, PlatzID, Artikelnummer, AuspraegungID, Aktiv) " +
                                    "VALUES(@mandant, @standort, @kommissionierzone, @lagerkennung, @platzID, @artikelnummer, @auspraegungID, @aktiv) " +
                                "END";

                // Runs one statement per item in list order, taking Mandant from each item, and
                // always writes -1 to Aktiv.
                list.ForEach(p => GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { mandant = p.Mandant, platzID = p.PlatzID, standort = p.Standort, 
                                                                                   kommissionierzone = p.Kommissionierzone, lagerkennung = p.Lagerkennung,
                                                                                   artikelnummer = p.Artikelnummer, auspraegungID = p.AuspraegungID, aktiv = -1}));
            }
            catch (Exception ex)
            {
                // Logged, then rethrown unchanged.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Deletes only a row that has this ID and belongs to this Mandant; an ID of another
        /// Mandant deletes nothing.
        /// </summary>
        public static void ExecuteDelete(Mandant mandant, Int32 id)
        {
            try
            {
                string sql = "DELETE FROM abaLagerplatzbestandsGrenzen WHERE Mandant = @Mandant AND ID = @id";

                GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { mandant = mandant.Id, id = id });
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Storage locations join on Mandant alone, so each article variant is paired with every
        /// storage location and, through the second left join, every place in it; the filters then
        /// narrow this product. For example, 2 variants and 3 locations with 4 places each give up
        /// to 24 joined rows before DISTINCT.
        /// </summary>
        public static List<LagerbestandsgrenzenItem> GetTemplate(Mandant mandant, string artikelnummerVon, string artikelnummerBis,
                                                                string standortVon, string standortBis,
                                                                string kommissionierzoneVon, string kommissionierzoneBis,
                                                                string lagerkennungVon, string lagerkennungBis,
                                                                string kurzbezeichnungVon, string kurzbezeichnungBis)
        {
            bool colKommissionierzone = false;

            // The zone column is optional. Checking first keeps the query valid where it is
            // missing, and in that case the zone bounds are ignored and Kommissionierzone stays
            // null.
            colKommissionierzone = mandant.MainDevice.RealConnection().ColumnExists(mandant.MainDevice.RealTransaction(), "ELBELORLagerplaetze", "USER_Kommissionierzone");

            var sql = "SELECT DISTINCT ELBELORArtikel.Mandant, ELBELORArtikel.Artikelnummer, ELBELORArtikelVarianten.AuspraegungID, ELBELORLagerorte.USER_Standort AS Standort";

            // A place's own zone wins, and the location's zone is used when the place has none.
            if (colKommissionierzone == true)
                sql = sql + ", isnull(ELBELORLagerplaetze.USER_Kommissionierzone, ELBELORLagerorte.USER_Kommissionierzone) as Kommissionierzone";

            // Lagerkennung is output only when both lagerkennung bounds are given, and PlatzID
            // only when both kurzbezeichnung bounds are given; otherwise they are NULL and 0, so
            // DISTINCT collapses rows to the coarser level. For example, without place bounds,
            // four places of one location yield one row with PlatzID 0.
            sql = sql + ", CASE WHEN isnull(@lagerkennungVon,'') <> '' and  isnull(@lagerkennungBis,'') <> '' then ELBELORLagerorte.Lagerkennung else NULL end AS Lagerkennung, " +
                           "CASE WHEN isnull(@kurzbezeichnungVon,'') <> '' and  isnull(@kurzbezeichnungBis,'') <> '' then ELBELORLagerplaetze.PlatzID else 0 end AS PlatzID ";

            sql = sql + "FROM ELBELORArtikel WITH(ReadUncommitted) INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted) ON ELBELORArtikelVarianten.Mandant = ELBELORArtikel.Mandant " +
                        "  AND ELBELORArtikelVarianten.Artikelnummer = ELBELORArtikel.Artikelnummer ";

            sql = sql + "LEFT JOIN ELBELORLagerorte WITH(ReadUncommitted) ON ELBELORLagerorte.Mandant = ELBELORArtikel.Mandant ";

            sql = sql + "LEFT JOIN ELBELORLagerplaetze WITH(ReadUncommitted) ON ELBELORLagerplaetze.Mandant = ELBELORLagerorte.Mandant " +
                        "  AND ELBELORLagerplaetze.Lagerkennung = ELBELORLagerorte.Lagerkennung ";

            // Each non-blank bound adds one inclusive comparison; for example, artikelnummerVon
            // "A" with an empty artikelnummerBis selects every number from "A" upward.
            sql = sql + "WHERE ELBELORArtikel.Mandant = @mandant ";

            if (string.IsNullOrWhiteSpace(artikelnummerVon) == false)
                sql = sql + " AND ELBELORArtikel.Artikelnummer >= @artikelnummerVon";
            if (string.IsNullOrWhiteSpace(artikelnummerBis) == false)
                sql = sql + " AND ELBELORArtikel.Artikelnummer <= @artikelnummerBis";

            // A condition on a left-joined column in WHERE drops rows without a match, so a
            // Standort bound also removes variants with no storage location.
            if (string.IsNullOrWhiteSpace(standortVon) == false)
                sql = sql + " AND ELBELORLagerorte.USER_Standort >= @standortVon";
            if (string.IsNullOrWhiteSpace(standortBis) == false)
                sql = sql + " AND ELBELORLagerorte.USER_Standort <= @standortBis";

            if (colKommissionierzone == true)
            {
                if (string.IsNullOrWhiteSpace(kommissionierzoneVon) == false)
                    sql = sql + " AND isnull(ELBELORLagerplaetze.USER_Kommissionierzone, ELBELORLagerorte.USER_Kommissionierzone) >= @kommissionierzoneVon";
                if (string.IsNullOrWhiteSpace(kommissionierzoneBis) == false)
                    sql = sql + " AND isnull(ELBELORLagerplaetze.USER_Kommissionierzone, ELBELORLagerorte.USER_Kommissionierzone) <= @kommissionierzoneBis";
            }

            if (string.IsNullOrWhiteSpace(lagerkennungVon) == false)
                sql = sql + " AND ELBELORLagerorte.Lagerkennung >= @lagerkennungVon";
            if (string.IsNullOrWhiteSpace(lagerkennungBis) == false)
                sql = sql + " AND ELBELORLagerorte.Lagerkennung <= @lagerkennungBis";

            // Likewise, a place-name bound drops locations that have no places.
            if (string.IsNullOrWhiteSpace(kurzbezeichnungVon) == false)
                sql = sql + " AND ELBELORLagerplaetze.Kurzbezeichnung >= @kurzbezeichnungVon";
            if (string.IsNullOrWhiteSpace(kurzbezeichnungBis) == false)
                sql = sql + " AND ELBELORLagerplaetze.Kurzbezeichnung <= @kurzbezeichnungBis";
            
            // Sorting fixes the order in which ExecuteInsert processes the rows.
            sql += " ORDER BY ELBELORArtikel.Mandant, ELBELORArtikel.Artikelnummer, ELBELORArtikelVarianten.AuspraegungID";

            // Every bound is always sent, because the CASE expressions use the lagerkennung and
            // kurzbezeichnung parameters even when no WHERE condition does.
            var param = new
            {
                mandant = mandant.Id,
                artikelnummerVon = artikelnummerVon,
                artikelnummerBis = artikelnummerBis,
                standortVon = standortVon,
                standortBis = standortBis,
                kommissionierzoneVon = kommissionierzoneVon,
                kommissionierzoneBis = kommissionierzoneBis,
                lagerkennungVon = lagerkennungVon,
                lagerkennungBis = lagerkennungBis,
                kurzbezeichnungVon = kurzbezeichnungVon,
                kurzbezeichnungBis = kurzbezeichnungBis
            };

            List<LagerbestandsgrenzenItem> list = GenericDeviceDapper.Query<LagerbestandsgrenzenItem>(mandant.MainDevice, sql, param).ToList();

            return list;
        }
    }
}
