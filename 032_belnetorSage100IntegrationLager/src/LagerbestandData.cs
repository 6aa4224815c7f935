/*
 * Reads warehouse stock for an article, or for every article of the Mandant, from the
 * storage-place tables and from pallet (Versandeinheit) tables, in plain, batch (Charge) and
 * serial-number form. Each public method builds a SQL string, adding optional filters for storage
 * places, Lagerkennungen and blocked storage, and runs it through man.MainDevice. It then folds
 * the result rows into one MengePositionItem per storage place and returns these in a
 * MengePositionItemCollection. The private nested classes are the row shapes the queries map into.
 * Every read uses readuncommitted, so totals can include uncommitted changes from other
 * transactions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using belnetor.Sage100.Integration.Data;
using FromSage = belnetor.Shared.FromSage;
using DataSchemaHelper = belnetor.Shared.Data.Data.DataSchemaHelper;
using Engine = Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Lager
{
    /// <summary>
    /// Holds only static methods and no state, so calls can be made in any order. Each call issues
    /// its own queries against the Mandant's main device.
    /// </summary>
    public class LagerbestandData
    {
        /// <summary>
        /// Row shape for one stock record of ELBELORLagerplatzbestaende, or for one grouped pallet
        /// sum per storage place. Query results fill its properties by column name.
        /// </summary>
        private class Lagerbestand
        {
            public string Artikelnummer { get; set; }
            public int AuspraegungID { get; set; }
            public int BestandsId { get; set; }
            public decimal Bestand { get; set; }
            public int PlatzId { get; set; }
            /// <summary>
            /// Initialised here so the list is never null. None of the methods below read or fill
            /// it.
            /// </summary>
            public List<ChargeBestand> Chargen = new List<ChargeBestand>();
        }

        /// <summary>
        /// Row shape for batch stock. BestandsId is set only by the per-Bestand query, and PlatzId
        /// only by the grouped queries.
        /// </summary>
        private class ChargeBestand
        {
            public int BestandsId { get; set; }
            public string Charge { get; set; }
            public decimal Menge { get; set; }
            public int PlatzId { get; set; }
            /// <summary>
            /// A missing expiry date comes back from SQL as today plus 99 years, so this is not
            /// null for rows from the queries below.
            /// </summary>
            public DateTime? Verfallsdatum { get; set; }

            /// <summary>
            /// Carries over only Charge and Menge. Place, Bestand and expiry stay behind, so merged
            /// batch items cannot be told apart by those values.
            /// </summary>
            public ChargePositionItem ToChargePositionItem()
            {
                return new ChargePositionItem
                {
                    Charge = Charge, Menge = Menge
                };
            }
        }

        /// <summary>
        /// Row shape for serial-number stock. Each row stands for one unit; callers add 1 per row
        /// rather than reading a quantity.
        /// </summary>
        private class SeriennummerBestand
        {
            public int BestandsId { get; set; }
            public string Seriennummer { get; set; }
            public int PlatzId { get; set; }

            public SeriennummerPositionItem ToSeriennummerPositionItem()
            {
                return new SeriennummerPositionItem
                {
                    Seriennummer = Seriennummer
                };
            }
        }

        /// <summary>
        /// Returns base-unit stock per article, Auspraegung and storage place, with batches and
        /// serial numbers attached where the article keeps them with stock. With artikel null, the
        /// article filter is dropped and every article of the Mandant is read. auspraegungId is
        /// then unused.
        /// </summary>
        public static MengePositionItemCollection GetLagerBestand(Engine.Mandant man, ArtikelItem artikel, int auspraegungId, int[] platzIds, string[] lagerkennungen, bool ignoreSperrLager)
        {
            // Selects single stock records. They are summed in C# rather than in SQL, because each
            // record may need conversion and its own batch or serial lookup.
            var sb = new StringBuilder(
                "select lb.Artikelnummer, lb.AuspraegungID, lb.BestandsId, lb.Bestand, lb.PlatzID from ELBELORLagerplatzbestaende lb with (readuncommitted) ");
            // Storage place and storage location are joined only when blocked storage must be
            // excluded. The blocking flags live in those tables.
            if (ignoreSperrLager)
            {
                sb.Append(" inner join ELBELORLagerplaetze lp with (readuncommitted) on lb.Mandant = lp.mandant and lb.PlatzId = lp.PlatzId ");
                sb.Append(" inner join ELBELORLagerorte lo with(readuncommitted) on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung");
            }

            sb.Append(" where lb.Mandant = @Mandant ");

            // auspraegungId filters only together with the article number, so it has no effect
            // when artikel is null.
            if (artikel != null)
                sb.Append("and lb.Artikelnummer = @artikelnummer and lb.AuspraegungId = @auspraegungId ");

            // ISNULL treats a missing flag as not blocked. A row is dropped if the location is a
            // Sperrlager, or if the place is blocked in general or for inventory.
            if (ignoreSperrLager)
                sb.Append(" and ISNULL(lo.IstSperrlager, 0) = 0 and ISNULL(lp.IstGesperrt, 0) = 0 and ISNULL(lp.IstGesperrtInventur, 0) = 0");

            // Null and empty arrays both mean no filter. An empty array is skipped because it
            // would produce an IN clause with no values.
            if (lagerkennungen != null && lagerkennungen.Length != 0)
                sb.Append(" and lb.Lagerkennung in @lagerkennungen");
            if (platzIds != null && platzIds.Length != 0)
                sb.Append(" and lb.PlatzId in @platzId");
            // Sorting by BestandsId gives a stable order within each group, so records and their
            // merged batches are added place by place in Bestand order.
            sb.Append(" order by BestandsId");
            // The anonymous object binds every parameter even when the SQL does not use it. The
            // arrays are bound to the IN parameters. The article number is null when no article is
            // given.
            var query = man.MainDevice.Query<Lagerbestand>(sb.ToString(), new { mandant = man.Id, auspraegungId, lagerkennungen, platzId = platzIds, artikelnummer = artikel?.Artikelnummer }).ToList();

            // The key is a composite string, so several stock records on the same article,
            // Auspraegung and place add into one item.
            var dict = new Dictionary<string, MengePositionItem>();
            // Groups by article and Auspraegung so that article master data and the unit
            // calculator are set up once per article, not once per row.
            var grps = query.GroupBy(c => new { c.Artikelnummer, c.AuspraegungID });
            foreach (var grp in grps)
            {
                // A passed-in article is reused for every group. This is correct only because the
                // article filter limits the query to that article. Otherwise the master data is
                // loaded inside the device's current connection and transaction.
                var artikelData = artikel ?? ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, grp.Key.Artikelnummer, true);
                // The calculator depends on the article's unit data, so it must be rebuilt for
                // each group.
                var mc = new MengenCalculator(artikelData);
                foreach (var best in grp)
                {
                    // For example, article "A100", Auspraegung 0 and place 17 give the key
                    // "A100::0::17", and every record on place 17 for that article adds into it.
                    var key = $"{grp.Key.Artikelnummer}::{grp.Key.AuspraegungID}::{best.PlatzId}";
                    IEnumerable<ChargeBestand> chargeBest = null;
                    IEnumerable<SeriennummerBestand> snrBest = null;
                    // Batch rows are fetched only for articles whose batch duty is MitBestand.
                    // Each stock record costs one extra query, so large result sets cause many
                    // round trips.
                    if (artikelData.Chargenpflicht == ((int)FromSage.ArtikelChargenPflicht.MitBestand))
                        chargeBest = GetChargeBestand(man, new[] { best.BestandsId });
                    // Serial numbers are fetched in the same way, and only when the article's
                    // Nachweispflicht is MitBestand.
                    if (artikelData.Nachweispflicht == ((int)FromSage.ArtikelSeriennummerPflicht.MitBestand))
                        snrBest = GetSeriennummerBestand(man, new[] { best.BestandsId });

                    MengePositionItem pi = null;
                    // The first record for a key creates the item. Later records for the same key
                    // reuse it.
                    if (!dict.ContainsKey(key))
                    {
                        pi = new MengePositionItem { Artikelnummer = grp.Key.Artikelnummer, AuspraegungID = grp.Key.AuspraegungID, LagerPlatzId = best.PlatzId };
                        dict.Add(key, pi);
                    }

                    pi = dict[key];
                    // Converts the record's stock, given in Basiseinheit, into the article's base
                    // quantity. Two records of 5 and 3 on place 17 give MengeBasis 8 for that key.
                    pi.MengeBasis += mc.GetMengeBasis(best.Bestand, FromSage.ArtikelMengenart.Basiseinheit, false);

                    // The query already selected only this BestandsId. The Where keeps merging
                    // tied to the current record. Merge combines the batch with any batch of the
                    // same item already collected from other records on the place.
                    if (chargeBest != null)
                        foreach (var charge in chargeBest.Where(c => c.BestandsId == best.BestandsId))
                            pi.Chargen.Merge(charge.ToChargePositionItem());

                    if (snrBest != null)
                        foreach (var sb2 in snrBest.Where(s => s.BestandsId == best.BestandsId))
                            pi.Seriennummern.Merge(sb2.ToSeriennummerPositionItem());
                }
            }
            // Items come out in dictionary order, which may not match the query's BestandsId
            // order.
            var retPiC = new MengePositionItemCollection();
            retPiC.AddRange(dict.Values);
            return retPiC;
        }

        /// <summary>
        /// Returns the summed stock of one article, Auspraegung and place, with no unit conversion
        /// and no blocking filters. SUM over no matching rows yields NULL, so the result may be
        /// null rather than zero.
        /// </summary>
        public static decimal? GetLagerBestand(Engine.Mandant man, string artikel, int auspraegungId, int platzId)
        {
            var sql = "SELECT SUM(Bestand) AS SumBestand FROM ELBELORLagerplatzbestaende with (readuncommitted) WHERE Mandant = @mandant AND Artikelnummer = @artikel AND AuspraegungID = @auspraegungId AND PlatzID = @platzId";
            return man.MainDevice.ExecuteScalar<decimal?>(sql, new { mandant = man.Id, auspraegungId, platzId, artikel });
        }

        /// <summary>
        /// Returns stock held on pallets per storage place for one article. artikel must not be
        /// null, because its fields are read directly.
        /// </summary>
        public static MengePositionItemCollection GetVersandeinheitenBestand(Engine.Mandant man, ArtikelItem artikel, int auspraegungId, int[] platzIds, string[] lagerKennungen, bool ignoreSperrLager)
        {
            // Any batch duty other than KeinePflicht switches to the batch-based pallet query, so
            // the result then also carries batches. GetValueOrDefault turns a null duty into 0
            // before the comparison.
            if (artikel.Chargenpflicht.GetValueOrDefault() != ((int)FromSage.ArtikelChargenPflicht.KeinePflicht))
                return GetVersandeinheitenChargeBestand(man, artikel, auspraegungId, null, platzIds, lagerKennungen, ignoreSperrLager);

            // Sums MengeBasis in SQL per article, Auspraegung and pallet place. The inner joins to
            // storage place and location are always present, so pallets whose place has no
            // matching place or location row are left out.
            var sql = "SELECT abaPalettenPos.Artikelnummer, abaPalettenPos.AuspraegungID, SUM(abaPalettenPos.MengeBasis) AS Bestand, abaPaletten.LagerplatzID AS PlatzId " +
                      "FROM abaPalettenPos WITH(ReadUncommitted) " +
                      "INNER JOIN abaPaletten WITH(ReadUncommitted)   ON abaPaletten.Mandant = abaPalettenPos.Mandant    AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit    AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr " +
                      "INNER JOIN ELBELORLagerplaetze lp WITH(ReadUncommitted)    ON lp.Mandant = abaPaletten.Mandant    AND lp.PlatzId = abaPaletten.LagerplatzID " +
                      "INNER JOIN ELBELORLagerorte lo WITH(ReadUncommitted)    ON lo.Mandant = lp.Mandant    AND lo.Lagerkennung = lp.Lagerkennung";
            // Only pallets whose status columns match these fixed values are counted. The compared
            // values are taken as stored in the table.
            var where = " WHERE abaPalettenPos.Mandant = @Mandant AND abaPalettenPos.Artikelnummer = @artikelnummer AND abaPalettenPos.AuspraegungID = @AuspraegungID " +
                         "AND abaPaletten.IstInBestand = -1 and abaPaletten.IstGeloescht = 0 and abaPaletten.Aktiv = -1";
            if (ignoreSperrLager)
                where += " AND ISNULL(lo.IstSperrlager, 0) = 0 AND ISNULL(lp.IstGesperrt, 0) = 0 AND ISNULL(lp.IstGesperrtInventur, 0) = 0";
            if (lagerKennungen != null && lagerKennungen.Length != 0)
                where += " and lp.Lagerkennung in @lagerKennungen";
            if (platzIds != null && platzIds.Length != 0)
                where += " AND lp.PlatzID IN @PlatzId";
            // The grouping includes the place, so the query returns at most one row per place and
            // the dictionary below mainly maps each row to its item.
            var group = " GROUP BY abaPalettenPos.Artikelnummer, abaPalettenPos.AuspraegungID, abaPaletten.LagerplatzID";
            sql += where;
            sql += group;
            // Rows map into Lagerbestand by column alias. The summed column is named Bestand, and
            // LagerplatzID is aliased as PlatzId.
            var query = man.MainDevice.Query<Lagerbestand>(sql, new { mandant = man.Id, auspraegungId, platzId = platzIds, lagerKennungen, artikelnummer = artikel.Artikelnummer }).ToList();
            
            var dict = new Dictionary<int, MengePositionItem>();
            foreach (var best in query)
            {
                MengePositionItem pi = null;
                if (!dict.ContainsKey(best.PlatzId))
                {
                    // Article and Auspraegung come from the arguments, not from the row. The SQL
                    // filters on the same values, so they agree.
                    pi = new MengePositionItem { Artikelnummer = artikel.Artikelnummer, AuspraegungID = auspraegungId, LagerPlatzId = best.PlatzId };
                    dict.Add(pi.LagerPlatzId, pi);
                }
                pi = dict[best.PlatzId];
                // The pallet sum is already a base quantity, so no MengenCalculator conversion is
                // done, unlike in the first GetLagerBestand.
                pi.MengeBasis += best.Bestand;
            }

            var retPiC = new MengePositionItemCollection();
            retPiC.AddRange(dict.Values);
            return retPiC;
        }

        /// <summary>
        /// Loads the batch rows for the given stock records. Batches join to ELBELORChargen through
        /// the record's article, so a batch name shared across articles is not mixed in.
        /// </summary>
        private static IEnumerable<ChargeBestand> GetChargeBestand(Engine.Mandant man, int[] bestandsIds)
        {
            var sql = "select ELBELORLagerplatzbestaendeChargen.Charge, ELBELORLagerplatzbestaendeChargen.Menge, ELBELORLagerplatzbestaendeChargen.BestandsId, " +
                      "isnull(ELBELORChargen.Verfallsdatum, DateAdd(YEAR, 99, GetDate())) AS Verfallsdatum " +
                      "from ELBELORLagerplatzbestaendeChargen with (readuncommitted) " +
                      " inner join ELBELORLagerplatzbestaende with (readuncommitted) on ELBELORLagerplatzbestaende.Mandant = ELBELORLagerplatzbestaendeChargen.Mandant and ELBELORLagerplatzbestaende.BestandsID = ELBELORLagerplatzbestaendeChargen.BestandsID" +
                      " inner join ELBELORChargen with (readuncommitted) on ELBELORChargen.Mandant = ELBELORLagerplatzbestaendeChargen.Mandant and ELBELORChargen.Charge = ELBELORLagerplatzbestaendeChargen.Charge " +
                      " and ELBELORChargen.Artikel = ELBELORLagerplatzbestaende.Artikelnummer";
            // The Auspraegung join is added only when the schema check reports the column. Without
            // it, batches are matched on Mandant, batch and article alone.
            if (DataSchemaHelper.AuspraegungIdExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction()))
                sql += "  and ELBELORChargen.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID";
            // Earliest expiry comes first, and batches without an expiry date come last because of
            // the 99-year substitute. Callers that merge in enumeration order therefore see
            // batches in FEFO order.
            sql += " where ELBELORLagerplatzbestaendeChargen.Mandant = @mandant and ELBELORLagerplatzbestaendeChargen.BestandsId in @bestandsIds order by isnull(ELBELORChargen.Verfallsdatum, DateAdd(YEAR, 99, GetDate())), ELBELORLagerplatzbestaendeChargen.BestandsId";
            return man.MainDevice.Query<ChargeBestand>(sql, new { mandant = man.Id, bestandsIds });
        }

        /// <summary>
        /// Loads serial numbers for the given stock records. There is no article join, so it relies
        /// on the BestandsIds to belong to the wanted article.
        /// </summary>
        private static IEnumerable<SeriennummerBestand> GetSeriennummerBestand(Engine.Mandant man, int[] bestandsIds)
        {
            var sql = "select Seriennummer, BestandsId from ELBELORLagerplatzbestaendeSerienNr with (readuncommitted) where Mandant = @mandant and bestandsId in @bestandsIds";
            return man.MainDevice.Query<SeriennummerBestand>(sql, new { mandant = man.Id, bestandsIds });
        }

        /// <summary>
        /// Returns batch stock per storage place for one article and Auspraegung, optionally
        /// limited to given batches. Each place gets the sum of its batch quantities and the list
        /// of its batches.
        /// </summary>
        public static MengePositionItemCollection GetChargeBestand(Engine.Mandant man, ArtikelItem artikel, int auspraegungId, string[] chargen, int[] platzIds, string[] lagerKennungen, bool ignoreSperrLager)
        {
            var sql = new StringBuilder(
                "select lbc.Charge, sum(lbc.Menge) Menge, lb.PlatzId, isnull(c.Verfallsdatum, DateAdd(YEAR, 99, GetDate())) AS Verfallsdatum");
            sql.Append(" from ELBELORLagerplatzbestaendeChargen lbc with (readuncommitted)");
            sql.Append(" inner join ELBELORLagerplatzbestaende lb with (readuncommitted)");
            sql.Append(" on lbc.Mandant = lb.Mandant and lbc.BestandsId = lb.BestandsId ");
            sql.Append(" inner join ELBELORChargen c with (readuncommitted) on c.Mandant = lbc.Mandant and c.Charge = lbc.Charge and c.Artikel = lb.Artikelnummer");
            // The same schema-dependent Auspraegung join as in the private batch query. It is
            // appended right after the ELBELORChargen join so that it extends that ON clause.
            if (DataSchemaHelper.AuspraegungIdExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction()))
                sql.Append("  and c.AuspraegungID = lb.AuspraegungID");
            // The blocking joins follow the batch join. Together with the filter further down,
            // they drop stock on blocked locations and places.
            if (ignoreSperrLager)
            {
                sql.Append(" inner join ELBELORLagerplaetze lp with (readuncommitted) on lb.Mandant = lp.mandant and lb.PlatzId = lp.PlatzId ");
                sql.Append(" inner join ELBELORLagerorte lo with(readuncommitted) on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung");
            }
            sql.Append(" where lb.Mandant = @mandant and lb.Artikelnummer = @artikelnummer and lb.AuspraegungId = @auspraegungId");

            // A null or empty chargen array returns all batches of the article.
            if (chargen != null && chargen.Length != 0)
                sql.Append(" and lbc.Charge in @chargen");

            if (ignoreSperrLager)
                sql.Append(" and ISNULL(lo.IstSperrlager, 0) = 0 and ISNULL(lp.IstGesperrt, 0) = 0 and ISNULL(lp.IstGesperrtInventur, 0) = 0");

            if (lagerKennungen != null && lagerKennungen.Length != 0)
                sql.Append(" and lb.Lagerkennung in @lagerKennungen");
            if (platzIds != null && platzIds.Length != 0)
                sql.Append(" and lb.PlatzId in @platzId");
            sql.Append(" group by lbc.Charge, lb.PlatzID, isnull(c.Verfallsdatum, DateAdd(YEAR, 99, GetDate()))");
            // Sorting by expiry first, with undated batches last, then by batch and place, makes
            // each place's batch list fill in expiry order.
            sql.Append(" order by isnull(c.Verfallsdatum, DateAdd(YEAR, 99, GetDate())), lbc.Charge, lb.PlatzID");

            var query = man.MainDevice.Query<ChargeBestand>(sql.ToString(), new { mandant = man.Id, auspraegungId, chargen, platzId = platzIds, lagerKennungen, artikelnummer = artikel.Artikelnummer }).ToList();
            var dict = new Dictionary<int, MengePositionItem>();
            foreach (var charge in query)
            {
                MengePositionItem pi = null;
                if (!dict.ContainsKey(charge.PlatzId))
                {
                    pi = new MengePositionItem { Artikelnummer = artikel.Artikelnummer, AuspraegungID = auspraegungId, LagerPlatzId = charge.PlatzId };
                    dict.Add(pi.LagerPlatzId, pi);
                }
                pi = dict[charge.PlatzId];
                // MengeBasis is the plain sum of batch quantities, with no unit conversion.
                // Batches of 4 and 6 on place 9 give 10.
                pi.MengeBasis += charge.Menge;
                pi.Chargen.Merge(charge.ToChargePositionItem());
            }
            var retPiC = new MengePositionItemCollection();
            retPiC.AddRange(dict.Values);
            return retPiC;
        }

        /// <summary>
        /// Returns pallet batch stock per storage place for one article. Pallet batch positions are
        /// joined to ELBELORChargen and filtered by article and Auspraegung directly, with no
        /// schema check.
        /// </summary>
        public static MengePositionItemCollection GetVersandeinheitenChargeBestand(Engine.Mandant man, ArtikelItem artikel, int auspraegungId, string[] chargen, int[] platzIds, string[] lagerKennungen, bool ignoreSperrLager)
        {
            var sql = "SELECT ELBELORChargen.Charge AS Charge, SUM(abaPalettenPosChargen.Menge) AS Menge, abaPaletten.LagerplatzID AS PlatzID, isnull(ELBELORChargen.Verfallsdatum, DateAdd(YEAR, 99, GetDate())) AS Verfallsdatum " +
                      "FROM ELBELORChargen WITH(ReadUncommitted) " +
                      "INNER JOIN abaPalettenPosChargen WITH(ReadUncommitted)   ON abaPalettenPosChargen.Mandant = ELBELORChargen.Mandant " +
                      "AND abaPalettenPosChargen.Charge = ELBELORChargen.Charge " +
                      "INNER JOIN abaPalettenPos WITH(ReadUncommitted)   ON abaPalettenPos.Mandant = abaPalettenPosChargen.Mandant " +
                      "AND abaPalettenPos.Versandeinheit = abaPalettenPosChargen.Versandeinheit AND abaPalettenPos.Belegjahr = abaPalettenPosChargen.Belegjahr " +
                      "AND abaPalettenPos.StID = abaPalettenPosChargen.StID   AND abaPalettenPos.Artikelnummer = ELBELORChargen.Artikel AND abaPalettenPos.AuspraegungID = ELBELORChargen.AuspraegungID " +
                      "INNER JOIN abaPaletten WITH(ReadUncommitted)   ON abaPaletten.Mandant = abaPalettenPos.Mandant AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit " +
                      "AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr INNER JOIN ELBELORLagerplaetze lp WITH(ReadUncommitted) ON lp.Mandant = abaPaletten.Mandant AND lp.PlatzId = abaPaletten.LagerplatzID " +
                      "INNER JOIN ELBELORLagerorte lo WITH(ReadUncommitted) ON lo.Mandant = lp.Mandant AND lo.Lagerkennung = lp.Lagerkennung";
            // The pallet status filter is the same as in GetVersandeinheitenBestand, so both
            // pallet queries count the same pallets.
            var where = " WHERE ELBELORChargen.Mandant = @Mandant AND ELBELORChargen.Artikel = @artikelnummer AND ELBELORChargen.AuspraegungID = @AuspraegungID " +
                         "AND abaPaletten.IstInBestand = -1 and abaPaletten.IstGeloescht = 0 and abaPaletten.Aktiv = -1";
            if (chargen != null && chargen.Length != 0)
                where += " and ELBELORChargen.Charge in @chargen";

            if (ignoreSperrLager)
                where += " AND ISNULL(lo.IstSperrlager, 0) = 0 AND ISNULL(lp.IstGesperrt, 0) = 0 AND ISNULL(lp.IstGesperrtInventur, 0) = 0";

            if (lagerKennungen != null && lagerKennungen.Length != 0)
                where += " and lp.Lagerkennung in @lagerKennungen";
            if (platzIds != null && platzIds.Length != 0)
                where += " AND lp.PlatzID IN @PlatzId";
            // Mandant, article and Auspraegung are fixed by the WHERE clause. The grouping
            // therefore yields one row per batch, place and expiry.
            var group = " GROUP BY ELBELORChargen.Mandant, ELBELORChargen.Artikel, ELBELORChargen.AuspraegungID, ELBELORChargen.Charge, abaPaletten.LagerplatzID, isnull(ELBELORChargen.Verfallsdatum, DateAdd(YEAR, 99, GetDate()))";
            // Orders by expiry, with undated batches last, then by batch and place, so batches are
            // merged in expiry order per place.
            var order = " ORDER BY ELBELORChargen.Mandant, ELBELORChargen.Artikel, ELBELORChargen.AuspraegungID, isnull(ELBELORChargen.Verfallsdatum, DateAdd(YEAR, 99, GetDate())), ELBELORChargen.Charge, abaPaletten.LagerplatzID";
            sql += where;
            sql += group;
            sql += order;

            var query = man.MainDevice.Query<ChargeBestand>(sql, new { mandant = man.Id, auspraegungId, chargen, platzId = platzIds, lagerKennungen, artikelnummer = artikel.Artikelnummer }).ToList();
            var dict = new Dictionary<int, MengePositionItem>();
            foreach (var best in query)
            {
                MengePositionItem pi = null;
                if (!dict.ContainsKey(best.PlatzId))
                {
                    pi = new MengePositionItem { Artikelnummer = artikel.Artikelnummer, AuspraegungID = auspraegungId, LagerPlatzId = best.PlatzId };
                    dict.Add(pi.LagerPlatzId, pi);
                }
                pi = dict[best.PlatzId];
                // Quantities are summed directly, with no unit conversion, as in the non-pallet
                // batch query.
                pi.MengeBasis += best.Menge;
                pi.Chargen.Merge(best.ToChargePositionItem());
            }

            var retPiC = new MengePositionItemCollection();
            retPiC.AddRange(dict.Values);
            return retPiC;
        }

        /// <summary>
        /// Returns serial-number stock per storage place for one article. Each distinct serial
        /// number on a place counts as one unit. lagerKennungen and ignoreSperrLager are optional
        /// and default to no filter.
        /// </summary>
        public static MengePositionItemCollection GetSeriennummerBestand(Engine.Mandant man, ArtikelItem artikel, int auspraegungId, string[] seriennummern, int[] platzIds, string[] lagerKennungen = null, bool ignoreSperrLager = false)
        {
            var sql = new StringBuilder(
                "select distinct lbs.Seriennummer, lb.PlatzId from ELBELORLagerplatzbestaendeSerienNr lbs with (readuncommitted)");
            sql.Append(" inner join ELBELORLagerplatzbestaende lb with (readuncommitted)");
            sql.Append(" on lbs.Mandant = lb.Mandant and lbs.BestandsId = lb.BestandsId ");
            if (ignoreSperrLager)
            {
                sql.Append(" inner join ELBELORLagerplaetze lp with (readuncommitted) on lb.Mandant = lp.mandant and lb.PlatzId = lp.PlatzId ");
                sql.Append(" inner join ELBELORLagerorte lo with(readuncommitted) on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung");
            }
            sql.Append(" where lb.Mandant = @mandant and lb.Artikelnummer = @artikelnummer and lb.AuspraegungId = @auspraegungId");

            // A null or empty seriennummern array returns all serial numbers of the article.
            if (seriennummern != null && seriennummern.Length != 0)
                sql.Append(" and lbs.Seriennummer in @seriennummern");

            if (ignoreSperrLager)
                sql.Append(" and ISNULL(lo.IstSperrlager, 0) = 0 and ISNULL(lp.IstGesperrt, 0) = 0 and ISNULL(lp.IstGesperrtInventur, 0) = 0");

            if (lagerKennungen != null && lagerKennungen.Length != 0)
                sql.Append(" and lb.Lagerkennung in @lagerKennungen");
            if (platzIds != null && platzIds.Length != 0)
                sql.Append(" and lb.PlatzId in @platzId");

            var query = man.MainDevice.Query<SeriennummerBestand>(sql.ToString(), new { mandant = man.Id, auspraegungId, seriennummern, platzId = platzIds, lagerKennungen, artikelnummer = artikel.Artikelnummer }).ToList();
            var dict = new Dictionary<int, MengePositionItem>();
            foreach (var snr in query)
            {
                MengePositionItem pi = null;
                if (!dict.ContainsKey(snr.PlatzId))
                {
                    pi = new MengePositionItem { Artikelnummer = artikel.Artikelnummer, AuspraegungID = auspraegungId, LagerPlatzId = snr.PlatzId };
                    dict.Add(pi.LagerPlatzId, pi);
                }
                pi = dict[snr.PlatzId];
                // One unit per serial. Three serial numbers on place 4 give MengeBasis 3 and three
                // merged serial items.
                pi.MengeBasis += 1;
                pi.Seriennummern.Merge(snr.ToSeriennummerPositionItem());
            }
            var retPiC = new MengePositionItemCollection();
            retPiC.AddRange(dict.Values);
            return retPiC;
        }

        /// <summary>
        /// Returns serial-number stock held on pallets per storage place for one article. Serial
        /// numbers are matched to pallet positions through article and Auspraegung, as in the
        /// pallet batch query.
        /// </summary>
        public static MengePositionItemCollection GetVersandeinheitenSeriennummerBestand(Engine.Mandant man, ArtikelItem artikel, int auspraegungId, string[] seriennummern, int[] platzIds, string[] lagerKennungen, bool ignoreSperrLager)
        {
            var sql = "SELECT abaSeriennummern.Seriennummer AS Seriennummer, SUM(ISNULL(abaPalettenPosSerienNr.Menge, 0)) AS Menge, abaPaletten.LagerplatzID AS PlatzID " +
                      "FROM abaSeriennummern WITH(ReadUncommitted) INNER JOIN abaPalettenPosSerienNr WITH(ReadUncommitted)   ON abaPalettenPosSerienNr.Mandant = abaSeriennummern.Mandant " +
                      "AND abaPalettenPosSerienNr.Seriennummer = abaSeriennummern.Seriennummer " +
                      "INNER JOIN abaPalettenPos WITH(ReadUncommitted)   ON abaPalettenPos.Mandant = abaPalettenPosSerienNr.Mandant AND abaPalettenPos.Versandeinheit = abaPalettenPosSerienNr.Versandeinheit " +
                      "AND abaPalettenPos.Belegjahr = abaPalettenPosSerienNr.Belegjahr AND abaPalettenPos.StID = abaPalettenPosSerienNr.StID   AND abaPalettenPos.Artikelnummer = abaSeriennummern.Artikel " +
                      "AND abaPalettenPos.AuspraegungID = abaSeriennummern.AuspraegungID INNER JOIN abaPaletten WITH(ReadUncommitted)   ON abaPaletten.Mandant = abaPalettenPos.Mandant AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit " +
                      "AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr INNER JOIN ELBELORLagerplaetze lp WITH(ReadUncommitted) ON lp.Mandant = abaPaletten.Mandant AND lp.PlatzId = abaPaletten.LagerplatzID " +
                      "INNER JOIN ELBELORLagerorte lo WITH(ReadUncommitted) ON lo.Mandant = lp.Mandant AND lo.Lagerkennung = lp.Lagerkennung";
            // Only IstInBestand is checked here. Deleted or inactive pallets are not filtered out,
            // unlike in the other two pallet queries.
            var where = " WHERE abaSeriennummern.Mandant = @Mandant AND abaSeriennummern.Artikel = @artikelnummer AND abaSeriennummern.AuspraegungID = @AuspraegungID " +
                         "AND abaPaletten.IstInBestand = -1";
            if (seriennummern != null && seriennummern.Length != 0)
                where += " and abaSeriennummern.Seriennummer in @seriennummern";

            if (ignoreSperrLager)
                where += " AND ISNULL(lo.IstSperrlager, 0) = 0 AND ISNULL(lp.IstGesperrt, 0) = 0 AND ISNULL(lp.IstGesperrtInventur, 0) = 0";

            if (lagerKennungen != null && lagerKennungen.Length != 0)
                where += " and lp.Lagerkennung in @lagerKennungen";
            if (platzIds != null && platzIds.Length != 0)
                where += " AND lp.PlatzID IN @PlatzId";
            // Groups by serial and pallet place, so a serial number occurs at most once per place
            // even if several pallet positions on that place list it.
            var group = " GROUP BY abaSeriennummern.Mandant, abaSeriennummern.Artikel, abaSeriennummern.AuspraegungID, abaSeriennummern.Seriennummer, abaPaletten.LagerplatzID";
            sql += where;
            sql += group;

            // Rows map into SeriennummerBestand. Seriennummer and PlatzID arrive by column name,
            // and the summed Menge column has no matching property.
            var query = man.MainDevice.Query<SeriennummerBestand>(sql, new { mandant = man.Id, auspraegungId, seriennummern, platzId = platzIds, lagerKennungen, artikelnummer = artikel.Artikelnummer }).ToList();
            var dict = new Dictionary<int, MengePositionItem>();
            foreach (var best in query)
            {
                MengePositionItem pi = null;
                if (!dict.ContainsKey(best.PlatzId))
                {
                    pi = new MengePositionItem { Artikelnummer = artikel.Artikelnummer, AuspraegungID = auspraegungId, LagerPlatzId = best.PlatzId };
                    dict.Add(pi.LagerPlatzId, pi);
                }
                pi = dict[best.PlatzId];
                // Each row counts as one unit, whatever quantity the SQL summed for that serial
                // number.
                pi.MengeBasis += 1;
                pi.Seriennummern.Merge(best.ToSeriennummerPositionItem());
            }

            var retPiC = new MengePositionItemCollection();
            retPiC.AddRange(dict.Values);
            return retPiC;
        }
    }
}
