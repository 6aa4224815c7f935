/*
 * Reads, writes, deletes and copies the per-article analysis characteristic rows of
 * abaArtikelAnalysenMerkmale, keyed by Mandant, Artikelnummer, AuspraegungID and MerkmalID. Each
 * read attaches a clone of the master characteristic from AnalysenMerkmaleData and, when deep is
 * set, the matching ratings and repetitions from the two sibling data classes. Delete always
 * removes those child rows too, and Save writes them only when deep is set. The copy path loads
 * the active source rows deeply, selects target article variants with ZielArtikel, and then
 * deletes, checks and saves cloned rows for each target; the count method runs the same target
 * query only to count. Every statement goes through man.MainDevice, so all calls share whatever
 * connection and transaction it holds.
 */
namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    using belnetor.RENROZO.ChargenAnalysen.Entities;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
    using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
    using ArtikelAnalysenMerkmaleBewertungItem = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleBewertungItem;
    using ArtikelAnalysenMerkmaleWiederholungItem = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleWiederholungItem;
    using ArtikelAnalysenMerkmaleItem = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem;
    using belnetor.Shared.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;

    public static class ArtikelAnalysenMerkmaleData
    {
        /// <summary>
        /// Used only by Save; the hand-written queries name the table inline, so a rename has to
        /// touch both.
        /// </summary>
        private const string Table = "abaArtikelAnalysenMerkmale";
        /// <summary>
        /// Joined with SqlReadOnlyProperties in Save into one comma-separated list of properties
        /// left out of the generated SQL.
        /// </summary>
        private static readonly string SqlIgnoreProperties = AnalysenMerkmaleBaseItem.IgnorePropertiesStammdaten;
        private static readonly string SqlReadOnlyProperties = AnalysenMerkmaleBaseItem.SqlReadOnlyProperties;

        /// <summary>
        /// Returns every row of one article variant, possibly an empty list. The master
        /// characteristic is looked up once per distinct MerkmalID and each row gets its own clone.
        /// With deep set, all ratings and repetitions of the variant come from one query each and
        /// are handed out by MerkmalID.
        /// </summary>
        public static IList<ArtikelAnalysenMerkmaleItem> Get(Mandant man, string artikelnummer, int auspraegungId, bool deep)
        {
            const string query = "SELECT * FROM abaArtikelAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";
            var parms = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
            };
            var rv = man.MainDevice.Query<ArtikelAnalysenMerkmaleItem>(query, parms, true).ToList();
            if (rv.Count > 0)
            {
                // Cache of master characteristics already fetched. Example: rows with MerkmalID 5,
                // 5 and 7 cause two AnalysenMerkmaleData.Get calls. A null master is not cached,
                // so an unknown MerkmalID is looked up again for every row that has it.
                IList<belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem> items = new List<belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem>();
                // Start as empty lists so the variables are never null when deep is false.
                IList<ArtikelAnalysenMerkmaleBewertungItem> bewertungen = new List<ArtikelAnalysenMerkmaleBewertungItem>();
                IList<ArtikelAnalysenMerkmaleWiederholungItem> wiederholungen = new List<ArtikelAnalysenMerkmaleWiederholungItem>();
                if (deep)
                {
                    // Uses the variant-wide overloads, one query per kind instead of one per
                    // characteristic; the per-item Where below does the split.
                    bewertungen = ArtikelAnalysenMerkmaleBewertungenData.Get(man, artikelnummer, auspraegungId);
                    wiederholungen = ArtikelAnalysenMerkmaleWiederholungenData.Get(man, artikelnummer, auspraegungId);
                }
                foreach (var item in rv)
                {
                    if (item != null)
                    {
                        var am = items.FirstOrDefault(p => p.MerkmalID == item.MerkmalID);
                        if (am == null)
                        {
                            am = AnalysenMerkmaleData.Get(man, item.MerkmalID);
                            if (am != null)
                            {
                                items.Add(am);
                            }
                        }
                        if (am != null)
                        {
                            // Each row gets a separate clone, so changing one row's master data
                            // leaves the cached instance and the other rows untouched.
                            item.AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)am.Clone();
                        }
                        // Runs after the master is attached, and also when no master was found and
                        // AnalysenMerkmal stays unset.
                        item.FillValues(false);
                        if (deep && bewertungen.Any())
                        {
                            // AddRange appends, so the lists are expected to start empty on
                            // freshly queried items.
                            item.Bewertungen.AddRange(bewertungen.Where(b => b.MerkmalID == item.MerkmalID));
                        }
                        if (deep && wiederholungen.Any())
                        {
                            item.Wiederholungen.AddRange(wiederholungen.Where(b => b.MerkmalID == item.MerkmalID));
                        }
                    }
                }
            }
            return rv;
        }

        /// <summary>
        /// Returns true when a row with the full four-part key exists; reads uncommitted data like
        /// the other queries.
        /// </summary>
        public static bool Exists(Mandant man, string artikelnummer, int auspraegungId, int merkmalId)
        {
            const string query = "SELECT 1 FROM abaArtikelAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID";
            var parms = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                MerkmalID = merkmalId,
            };
            return man.MainDevice.Exists(query, parms);
        }

        /// <summary>
        /// Returns null when no row matches the four-part key. Unlike the list overload, the master
        /// is fetched without a cache, and the deep load uses the MerkmalID-specific overloads, so
        /// the Where filter only re-checks what the query already limited.
        /// </summary>
        public static ArtikelAnalysenMerkmaleItem Get(Mandant man, string artikelnummer, int auspraegungId, int merkmalId, bool deep)
        {
            const string query = "SELECT * FROM abaArtikelAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID";
            var parms = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                MerkmalID = merkmalId,
            };
            var item = man.MainDevice.QueryFirstOrDefault<ArtikelAnalysenMerkmaleItem>(query, parms);
            if (item == null)
            {
                return null;
            }
            var am = AnalysenMerkmaleData.Get(man, item.MerkmalID);
            if (am != null)
            {
                item.AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)am.Clone();
            }
            item.FillValues(false);
            if (deep)
            {
                var bewertungen = ArtikelAnalysenMerkmaleBewertungenData.Get(man, artikelnummer, auspraegungId, merkmalId);
                var wiederholungen = ArtikelAnalysenMerkmaleWiederholungenData.Get(man, artikelnummer, auspraegungId, merkmalId);
                if (bewertungen.Any())
                {
                    item.Bewertungen.AddRange(bewertungen.Where(b => b.MerkmalID == item.MerkmalID));
                }
                if (wiederholungen.Any())
                {
                    item.Wiederholungen.AddRange(wiederholungen.Where(b => b.MerkmalID == item.MerkmalID));
                }
            }
            return item;
        }

        /// <summary>
        /// Shallow save: only the main row is written, never the ratings or repetitions.
        /// </summary>
        public static void Save(Mandant man, ArtikelAnalysenMerkmaleItem item)
        {
            Save(man, item, false);
        }

        /// <summary>
        /// Builds the SQL through SqlBuilder with the four-part key as where clause, then runs it
        /// with the item's own parameters. With deep set, the child lists are saved afterwards with
        /// the parent item passed along for their keys.
        /// </summary>
        public static void Save(Mandant man, ArtikelAnalysenMerkmaleItem item, bool deep)
        {
            var where = "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID";
            var ignoreProperties = string.Join(",", SqlReadOnlyProperties, SqlIgnoreProperties);
            var query = SqlBuilder.GetSqlSaveString<ArtikelAnalysenMerkmaleItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, where, null, ignoreProperties, true);
            man.MainDevice.Execute(query, item.GetDynamicParameters(null));
            if (deep)
            {
                ArtikelAnalysenMerkmaleBewertungenData.SaveList(man, item, item.Bewertungen);
                ArtikelAnalysenMerkmaleWiederholungenData.SaveList(man, item, item.Wiederholungen);
            }
        }

        public static void Delete(Mandant man, ArtikelAnalysenMerkmaleItem item)
        {
            Delete(man, item.Artikelnummer, item.AuspraegungID, item.MerkmalID);
        }

        /// <summary>
        /// Child rows are deleted before the main rows. A null merkmalId drops the MerkmalID
        /// condition, so every characteristic of the variant is removed. The MerkmalID parameter is
        /// always passed, even when the query does not use it.
        /// </summary>
        public static void Delete(Mandant man, string artikelnummer, int auspraegungId, int? merkmalId)
        {
            ArtikelAnalysenMerkmaleBewertungenData.Delete(man, artikelnummer, auspraegungId, merkmalId);
            ArtikelAnalysenMerkmaleWiederholungenData.Delete(man, artikelnummer, auspraegungId, merkmalId);
            var query = $"DELETE FROM abaArtikelAnalysenMerkmale WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungId = @AuspraegungId";
            if (merkmalId != null)
            {
                query += " AND MerkmalID = @MerkmalID";
            }
            var parms = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                MerkmalID = merkmalId,
            };
            man.MainDevice.Execute(query, parms);
        }

        /// <summary>
        /// Copies the active characteristics of one source variant to every target variant found by
        /// ZielArtikel and returns the number of rows saved. Example: two targets, three active
        /// source rows, none present yet, gives 6. An empty artikelnummer throws
        /// ArgumentNullException. When the source has no active rows, the result is 0 and the
        /// target query is not run.
        /// </summary>
        public static int CopyAnalysenMerkmaleArtikel(Mandant man, string artikelnummer, int auspraegungId, string artikelgruppeZielVon, string artikelgruppeZielBis, string artikelnummerZielVon, string artikelnummerZielBis, int? auspraegungIdZielVonBis, bool deleteExisting, bool overwriteExisting)
        {
            if (string.IsNullOrEmpty(artikelnummer)) throw new ArgumentNullException(nameof(artikelnummer));
            var items = Get(man, artikelnummer, auspraegungId, true);
            if (items == null || items.Count == 0) return 0;
            // The saves happen in this order: characteristic group, then the row's index, then the
            // master's index.
            items = items.Where(p => p.Aktiv).OrderBy(p => p.AnalysenMerkmal?.MerkmalGruppe).ThenBy(p => p.AnzeigeIndex).ThenBy(p => p.AnalysenMerkmal?.AnzeigeIndex).ToList();
            if (items.Count == 0) return 0;
            var query = ZielArtikel(artikelgruppeZielVon, artikelgruppeZielBis, artikelnummerZielVon, artikelnummerZielBis, auspraegungIdZielVonBis);
            // Every parameter is added, even those whose condition ZielArtikel left out of the
            // SQL.
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(query);
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("ArtikelnummerZielVon", typeof(string), artikelnummerZielVon);
            cmd.AppendInParameter("ArtikelnummerZielBis", typeof(string), artikelnummerZielBis);
            // A null filter becomes 0 here, but ZielArtikel adds the AuspraegungID condition only
            // when the value is not null, so that 0 is never compared.
            cmd.AppendInParameter("AuspraegungIdZielVonBis", typeof(int), auspraegungIdZielVonBis ?? 0);
            cmd.AppendInParameter("ArtikelgruppeZielVon", typeof(string), artikelgruppeZielVon);
            cmd.AppendInParameter("ArtikelgruppeZielBis", typeof(string), artikelgruppeZielBis);
            cmd.AppendInParameter("HerkunftsArtikelnummer", typeof(string), artikelnummer);
            cmd.AppendInParameter("HerkunftsAuspraegungID", typeof(int), auspraegungId);
            var c = 0;
            using var reader = cmd.ExecuteReader();
            while (reader.Read())
            {
                // Column names come from the SELECT list built by ZielArtikel.
                var znummer = reader.GetString("Artikelnummer");
                var zauspraegungId = reader.GetInt32("AuspraegungID");
                // With deleteExisting, all of the target's characteristics are removed first, so
                // every source row is then saved, whatever overwriteExisting is.
                if (deleteExisting)
                    Delete(man, znummer, zauspraegungId, null);
                foreach (var item in items)
                {
                    // Without overwriteExisting, an existing target row is kept and not counted.
                    var exists = Exists(man, znummer, zauspraegungId, item.MerkmalID);
                    if (exists && overwriteExisting)
                    {
                        Delete(man, znummer, zauspraegungId, item.MerkmalID);
                        // Checked again after deleting so the copy is saved only if the row is
                        // really gone.
                        exists = Exists(man, znummer, zauspraegungId, item.MerkmalID);
                    }
                    if (!exists)
                    {
                        // The clone is repointed to the target key and saved with the shallow
                        // Save, so only the main row is written, even though the source was loaded
                        // deep.
                        var save = item.Clone(true, true);
                        save.Artikelnummer = znummer;
                        save.AuspraegungID = zauspraegungId;
                        save.Aktiv = true;
                        Save(man, save);
                        c += 1;
                    }
                }
            }
            return c;
        }

        /// <summary>
        /// Counts the target variants that CopyAnalysenMerkmaleArtikel would process, using the
        /// same query and parameters. It never reads source rows, so it can return more than 0
        /// where the copy returns 0 because the source has no active characteristics.
        /// </summary>
        public static int CopyAnalysenMerkmaleArtikelCount(Mandant man, string artikelnummer, int auspraegungId, string artikelgruppeZielVon, string artikelgruppeZielBis, string artikelnummerZielVon, string artikelnummerZielBis, int? auspraegungIdZielVonBis)
        {
            if (string.IsNullOrEmpty(artikelnummer)) throw new ArgumentNullException(nameof(artikelnummer));
            var query = ZielArtikel(artikelgruppeZielVon, artikelgruppeZielBis, artikelnummerZielVon, artikelnummerZielBis, auspraegungIdZielVonBis);
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(query);
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("ArtikelnummerZielVon", typeof(string), artikelnummerZielVon);
            cmd.AppendInParameter("ArtikelnummerZielBis", typeof(string), artikelnummerZielBis);
            cmd.AppendInParameter("AuspraegungIdZielVonBis", typeof(int), auspraegungIdZielVonBis ?? 0);
            cmd.AppendInParameter("ArtikelgruppeZielVon", typeof(string), artikelgruppeZielVon);
            cmd.AppendInParameter("ArtikelgruppeZielBis", typeof(string), artikelgruppeZielBis);
            cmd.AppendInParameter("HerkunftsArtikelnummer", typeof(string), artikelnummer);
            cmd.AppendInParameter("HerkunftsAuspraegungID", typeof(int), auspraegungId);
            var c = 0;
            using var reader = cmd.ExecuteReader();
            while (reader.Read())
            {
                var znummer = reader.GetString("Artikelnummer");
                var zauspraegungId = reader.GetInt32("AuspraegungID");
                c += 1;
            }
            return c;
        }

        public static string ZielArtikel(string artikelgruppeZielVon, string artikelgruppeZielBis, string artikelnummerZielVon, string artikelnummerZielBis, int? auspraegungIdZielVonBis)
        {
            var where = "SELECT ELBELORArtikel.Mandant, ELBELORArtikel.Artikelnummer, ELBELORArtikelvarianten.AuspraegungID FROM ELBELORArtikel WITH (ReadUnCommitted) INNER JOIN ELBELORArtikelvarianten WITH (ReadUncommitted)  ON (ELBELORArtikelvarianten.Mandant = ELBELORArtikel.Mandant  AND ELBELORArtikelvarianten.Artikelnummer = ELBELORArtikel.Artikelnummer) LEFT JOIN ELBELORArtikelgruppen  ON (ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant  AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe  AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe  AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe)";
            where += " WHERE ELBELORArtikel.Mandant = @Mandant";
            // -- nur chargenpflichtige artikel!
            where += " AND ISNULL(ELBELORArtikel.Chargenpflicht, 0) != 0";
            // Article numbers are compared as strings, so the range follows the database's text
            // ordering, not a numeric one.
            if (!string.IsNullOrEmpty(artikelnummerZielVon)) where += " AND ELBELORArtikel.Artikelnummer >= @ArtikelnummerZielVon";
            if (!string.IsNullOrEmpty(artikelnummerZielBis)) where += " AND ELBELORArtikel.Artikelnummer <= @ArtikelnummerZielBis";
            if (auspraegungIdZielVonBis != null) where += " AND ELBELORArtikelvarianten.AuspraegungID = @AuspraegungIdZielVonBis";
            if (!string.IsNullOrEmpty(artikelgruppeZielVon)) where += " AND ELBELORArtikel.Artikelgruppe >= @ArtikelgruppeZielVon";
            if (!string.IsNullOrEmpty(artikelgruppeZielBis)) where += " AND ELBELORArtikel.Artikelgruppe <= @ArtikelgruppeZielBis";
            where += " AND NOT ((ELBELORArtikel.Artikelnummer = @HerkunftsArtikelnummer) AND (ELBELORArtikelvarianten.AuspraegungID = @HerkunftsAuspraegungID))";
            return where;
        }
    }
}
