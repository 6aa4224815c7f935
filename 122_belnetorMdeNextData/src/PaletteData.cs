/*
 * Loads pallets with their whole sub-pallet hierarchy and builds the object tree in memory from
 * flat rows. The first Get runs one batch, either the stored procedure or a SQLite script, that
 * returns six result sets. It then attaches locations, load carriers, positions, batches, serial
 * numbers and scanned quantities, and links sub-pallets from the same flat list. The second Get
 * walks parents and children one query at a time through a shared dictionary cache, then loads
 * each cached pallet's details with separate queries. Both paths finish by attaching articles to
 * the positions.
 */
using Dapper;

using belnetor.Extensions.Data;

using System.Collections.Generic;
using System.Data;
using System.Linq;


namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Datenzugriff auf Palettenstamm.
    /// </summary>
    public static class PaletteData
    {
        /// <summary>
        /// Verteilt gescannte Positionen auf die passenden Palettenpositionen.
        /// </summary>
        /// <param name="palPos"></param>
        /// <param name="positions"></param>
        private static void DistributeGescanntePositionen(PalettenPosItem palPos, IEnumerable<GescanntePositionItem> positions)
        {
            // With null there is nothing to merge, which is how LoadPaletteFlat skips this step
            // after it has merged scanned quantities itself.
            if (positions == null) return;

            // A scanned row belongs to a position only when Versandeinheit, Belegjahr and StID all
            // match.
            var positionEnum = positions.Where(a =>
                    a.Versandeinheit == palPos.Versandeinheit
                    && a.Belegjahr == palPos.Belegjahr
                    && a.StID == palPos.StID);

            foreach (var pos in positionEnum)
            {
                // The quantity is read anew on each pass after the previous SetMenge, so two
                // matching scans are merged one after the other onto the same position.
                var men = palPos.ToMenge();
                men.Merge(pos.ToMengePosition());
                palPos.SetMenge(men);
            }
        }

        /// <summary>
        /// Verteilt die flach gelesenen Palettenköpfe auf die passendenPaletten.
        /// </summary>
        /// <param name="pal"></param>
        /// <param name="paletten"></param>
        private static void DistributeSubPaletten(PalettenItem pal, IEnumerable<PalettenItem> paletten)
        {
            // A child points at the parent through VaterVersandeinheit and VaterBelegjahr. A row
            // that names its own Versandeinheit as parent is excluded, so a pallet 100 with
            // VaterVersandeinheit 100 is not its own child and the recursion ends.
            pal.ChildPaletten = paletten.Where(a =>
                    a.VaterVersandeinheit == pal.Versandeinheit
                    && a.VaterBelegjahr == pal.Belegjahr
                    && a.Versandeinheit != a.VaterVersandeinheit).ToList();
            // Recursion goes through the same flat list, so the child objects are the same
            // instances that Get already filled with positions.
            foreach (var item in pal.ChildPaletten) DistributeSubPaletten(item, paletten);
        }

        /// <summary>
        /// Nimmt das T-SQL Select zu SQLite.
        /// </summary>
        /// <returns></returns>
        private static string GetSqliteSelect()
        {
            // The script fills a temp register: the requested pallet, with any year when
            // @Belegjahr is null or 0, plus every descendant found through the recursive CTE on
            // the parent keys. It then selects, in this order, pallets, load carriers, positions,
            // batches, serial numbers and scanned positions for the pallets in the register, and
            // drops the register at the end. That order must match the reads in Get.
            return @" " +
                // Palettenregister bauen
                @"DROP TABLE if exists _paletten;" +
                @"CREATE TEMP TABLE _paletten(Mandant INTEGER, Versandeinheit INTEGER, Belegjahr INTEGER, LagerplatzID INTEGER);" +
                // Hierarchie mit cte recursive bauen
                @"with RECURSIVE cte(Mandant, Versandeinheit, Belegjahr, LagerplatzID) " +
                @"as (select Mandant, Versandeinheit, Belegjahr, LagerplatzID from abaPaletten where Mandant = @Mandant " +
                @"and Versandeinheit = @Versandeinheit and (Belegjahr = @Belegjahr or ifnull(@Belegjahr, 0) = 0) " +
                @"union all select p.Mandant, p.Versandeinheit, p.Belegjahr, p.LagerplatzID from abaPaletten p inner join cte " +
                @"on p.Mandant = cte.Mandant and p.VaterVersandeinheit = cte.Versandeinheit and p.VaterBelegjahr = cte.Belegjahr) " +
                @"insert into _paletten(Mandant, Versandeinheit, Belegjahr, LagerplatzID) select Mandant, Versandeinheit, Belegjahr, LagerplatzID from cte;" +
                // aus dem Register das Select der Palette bauen
                "select * from abaPaletten p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr;" +
                // LTs
                "select * from abaPalettenLadungstraeger p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr;" +
                // PalPos
                "select * from abaPalettenPos p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr;" +
                // PalPosChargen
                "select * from abaPalettenPosChargen p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr;" +
                // PalPosSerienNr
                "select * from abaPalettenPosSerienNr p inner join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit and p.Belegjahr = tp.BelegJahr;" +
                // Gescannte Positionen
                "select * from abaTmpMDEGescanntePositionen p inner " +
                "join _paletten tp on p.Mandant = tp.Mandant and p.Versandeinheit = tp.Versandeinheit " +
                "and p.Belegjahr = tp.BelegJahr; " +
                // Im Anschluss abräumen
                "DROP TABLE _paletten;";
        }

        /// <summary>
        /// Gibt die Palette nach Versandeinheit/Belegjahr gefiltert zurück.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="versandeinheit"></param>
        /// <param name="belegJahr"></param>
        /// <returns></returns>
        public static IEnumerable<PalettenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short? belegJahr = null)
        {
            // Each field list is read with its own class name, so the positions are read with
            // the position's user fields.
            var paletteUserFielList = conn.GetUserDefinedFields(trans, new PalettenItem().UserDefinedFieldsClassName);
            // Each field list is fetched before the reader opens, so these queries do not run
            // while the multi-result reader is active.
            var palPosUserFielList = conn.GetUserDefinedFields(trans, new PalettenPosItem().UserDefinedFieldsClassName);
            var spn = "abaProcMdeGetPalette";
            var ct = CommandType.StoredProcedure;
            // On SQLite the stored procedure call is replaced by the text script, which yields the
            // same six result sets.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
            {
                spn = GetSqliteSelect();
                ct = CommandType.Text;
            }

            List<PalettenItem> palettes;
            List<PalettenLadungstraegerItem> ladungstraegern;
            List<PalettenPosItem> positionen;
            List<PalettenPosChargenItem> chargen;
            List<PalettenPosSerienNrItem> serien;
            List<GescanntePositionItem> gescanntePositions;

            // belegJahr is passed as null when it is not given, and the SQLite script treats that
            // as any year.
            using (var reader = conn.ExecuteReader(
                spn, new
                {
                    @Mandant = manId,
                    @Versandeinheit = versandeinheit,
                    @Belegjahr = belegJahr
                }, trans, null, ct))
            {
                // Each read must match the order of the result sets, and NextResult moves to the
                // next set between reads.
                palettes = reader.ReadWithUserFields<PalettenItem>(paletteUserFielList).ToList();
                reader.NextResult();
                ladungstraegern = reader.Parse<PalettenLadungstraegerItem>().ToList();
                reader.NextResult();
                positionen = reader.ReadWithUserFields<PalettenPosItem>(palPosUserFielList).ToList();
                reader.NextResult();
                chargen = reader.Parse<PalettenPosChargenItem>().ToList();
                reader.NextResult();
                serien = reader.Parse<PalettenPosSerienNrItem>().ToList();
                reader.NextResult();
                gescanntePositions = reader.Parse<GescanntePositionItem>().ToList();
                reader.NextResult();
            }

            var locations = new List<LagerplaetzeItem>();
            // Each distinct location is loaded once; a missing one (ID 0) is skipped, an unknown ID
            // throws ArgumentException.
            foreach (var lagPlatzId in palettes.Select(a => a.LagerplatzID.GetValueOrDefault()).Where(id => id != 0).Distinct())
            {
                var lagerPlatz = LagerplatzData.Get(conn, trans, manId, lagPlatzId)
                    ?? throw new System.ArgumentException(string.Format("Palette.Lagerplatz = {0}", lagPlatzId));
                locations.Add(lagerPlatz);
            }

            foreach (var pal in palettes)
            {
                // Pallets without a location ask for ID 0, which was not loaded, so LagerPlatz
                // stays null unless a loaded location has PlatzID 0.
                pal.LagerPlatz = locations.Find(a => pal.LagerplatzID.GetValueOrDefault() == a.PlatzID);
                pal.Ladungstraegern = ladungstraegern
                    .Where(a => a.Versandeinheit == pal.Versandeinheit && a.BelegJahr == pal.Belegjahr).ToList();
                // Positions are attached to every loaded pallet, sub-pallets included, because
                // palettes holds the whole hierarchy.
                DistributePositionen(pal, positionen, chargen, serien, gescanntePositions);
            }

            // The filter is deferred LINQ, so Any, the loop and the caller each run it again over
            // palettes. Only Versandeinheit is compared, so with no year given, pallets of several
            // years can be returned.
            var palEnum = palettes.Where(a => a.Versandeinheit == versandeinheit);
            // An empty result returns before sub-pallets and articles are loaded.
            if (!palEnum.Any()) return palEnum;

            foreach (var pal in palEnum) DistributeSubPaletten(pal, palettes);
            // Articles are loaded once for all positions of the whole hierarchy, not per pallet.
            DistributeArtikeln(conn, trans, positionen);

            return palEnum;
        }

        /// <summary>
        /// Gibt die Palette nach anderen Parametern gefiltert zurück.
        /// </summary>
        /// <param name="conn">Die Datenbankverbindung.</param>
        /// <param name="trans">Die Datenbanktransaktion.</param>
        /// <param name="prms">Die Prädikate für den Abruf.</param>
        /// <returns>Die gefundenen Paletten.</returns>
        public static IEnumerable<PalettenItem> Get(IDbConnection conn, IDbTransaction trans, Dictionary<string, object> prms)
        {

            // The matched pallets form the result. Their ancestors and descendants are added to
            // the cache and can be reached only through ChildPaletten and VaterPalette.
            var result = conn.SelectByClause<PalettenItem>(prms, trans);

            // ToDictionary throws on a repeated CollectionKey, so each matched pallet must have a
            // distinct key.
            var dic = result.ToDictionary(p => p.CollectionKey);

            foreach (var item in result)
            {
                var pal = item;
                // Stops at a pallet with no parent, one whose parent is itself, or one whose parent
                // is already in the cache (its chain is walked from there).
                while (pal != null && pal.VaterVersandeinheit.GetValueOrDefault() > 0 && pal.VaterVersandeinheit != pal.Versandeinheit)
                {
                    pal = GetVaterHead(conn, trans, pal, dic);
                };
            }

            // The values are copied to a list because GetChildPalettenHeads adds to the
            // dictionary, and a dictionary changed during enumeration throws.
            foreach (var item in dic.Values.ToList())
            {
                GetChildPalettenHeads(conn, trans, item, dic);
            }

            // Details are loaded only after the hierarchy is complete, one set of queries per
            // cached pallet.
            foreach (PalettenItem item in dic.Values)
            {
                LoadPaletteFlat(conn, trans, item);
            }

            return result;
        }

        private static PalettenItem GetVaterHead(IDbConnection conn, IDbTransaction trans,
            PalettenItem palette, Dictionary<string, PalettenItem> cache)
        {
            // The parent is looked up by the Mandant of the child and by its parent keys.
            var prms = new Dictionary<string, object>
                {
                    {"Mandant", palette.Mandant},
                    {"Versandeinheit", palette.VaterVersandeinheit},
                    {"Belegjahr", palette.VaterBelegjahr}
                };
            var result = conn.SelectByKey<PalettenItem>(prms, trans);

            // A parent already in the cache is not added again; null tells the caller to stop.
            if (cache.ContainsKey(result.CollectionKey)) return null;
            cache.Add(result.CollectionKey, result);

            return result;
        }

        /// <summary>
        /// Finds the direct children of a pallet, links both directions, and descends into children
        /// that are seen for the first time.
        /// </summary>
        private static void GetChildPalettenHeads(IDbConnection conn, IDbTransaction trans,
            PalettenItem palette, Dictionary<string, PalettenItem> cache)
        {
            var prms = new Dictionary<string, object>
                {
                    {"Mandant", palette.Mandant},
                    {"VaterVersandeinheit", palette.Versandeinheit},
                    {"VaterBelegjahr", palette.Belegjahr}
                };
            var childs = conn.SelectByClause<PalettenItem>(prms, trans);
            foreach (var item in childs)
            {
                // A child already in the cache is linked as the cached instance, so each pallet
                // appears once in the tree.
                var isNew = !cache.ContainsKey(item.CollectionKey);
                if (isNew) cache.Add(item.CollectionKey, item);
                var pal = cache[item.CollectionKey];
                palette.ChildPaletten.Add(pal);
                pal.VaterPalette = palette;

                // Recurses only into newly cached pallets; cached ones are expanded by the caller's
                // loop or at their first insertion.
                if (isNew) GetChildPalettenHeads(conn, trans, pal, cache);
            }
        }

        /// <summary>
        /// Sub-positions are the positions on the same pallet whose ReferenzStID equals this StID.
        /// Each gets its batches and serial numbers and is expanded in turn.
        /// </summary>
        private static void DistributeSubPositionen(PalettenPosItem palPos, IEnumerable<PalettenPosItem> positionen,
            IEnumerable<PalettenPosChargenItem> chargen, IEnumerable<PalettenPosSerienNrItem> serien,
            IEnumerable<GescanntePositionItem> gescanntePositions)
        {
            palPos.SubPositionen.AddRange(
                positionen.Where(p => p.Versandeinheit == palPos.Versandeinheit
                    && p.Belegjahr == palPos.Belegjahr
                    && p.ReferenzStID == palPos.StID));
            palPos.SubPositionen.ForEach(p =>
            {
                p.Chargen.AddRange(chargen.Where(c => c.Versandeinheit == p.Versandeinheit
                    && c.Belegjahr == p.Belegjahr
                    && c.StID == p.StID));
                p.Serien.AddRange(serien.Where(c => c.Versandeinheit == p.Versandeinheit
                    && c.Belegjahr == p.Belegjahr
                    && c.StID == p.StID));
                DistributeSubPositionen(p, positionen, chargen, serien, gescanntePositions);
            });
            // Scanned quantities are merged after the children are expanded, so every level gets
            // its own matches by StID.
            DistributeGescanntePositionen(palPos, gescanntePositions);
        }

        /// <summary>
        /// Top-level positions are those with ReferenzStID null or 0. Scanned quantities reach them
        /// through the DistributeSubPositionen call on each one.
        /// </summary>
        internal static void DistributePositionen(PalettenItem pal,
            IEnumerable<PalettenPosItem> positionen, IEnumerable<PalettenPosChargenItem> chargen,
            IEnumerable<PalettenPosSerienNrItem> serien, IEnumerable<GescanntePositionItem> gescanntePositions)
        {
            // A pallet that already holds positions is left as it is, so a repeated call adds
            // nothing twice.
            if (pal.Positionen.Any()) return;
            pal.Positionen.AddRange(positionen.Where(p => p.Versandeinheit == pal.Versandeinheit
                    && p.Belegjahr == pal.Belegjahr
                    && p.ReferenzStID.GetValueOrDefault() == 0));
            pal.Positionen.ForEach(p =>
            {
                p.Chargen.AddRange(chargen.Where(c => c.Versandeinheit == p.Versandeinheit
                    && c.Belegjahr == p.Belegjahr
                    && c.StID == p.StID));
                p.Serien.AddRange(serien.Where(c => c.Versandeinheit == p.Versandeinheit
                    && c.Belegjahr == p.Belegjahr
                    && c.StID == p.StID));
                DistributeSubPositionen(p, positionen, chargen, serien, gescanntePositions);
            });
        }

        /// <summary>
        /// Loads one pallet's details with separate queries instead of the multi-result batch in
        /// Get.
        /// </summary>
        private static void LoadPaletteFlat(IDbConnection conn, IDbTransaction trans, PalettenItem palette)
        {
            // A pallet without a location asks for ID 0, and the result is stored whatever it is.
            palette.LagerPlatz = LagerplatzData.Get(conn, trans, palette.Mandant, palette.LagerplatzID.GetValueOrDefault());

            // Positions, load carriers and serial numbers use the same key dictionary.
            var prms = new Dictionary<string, object>
                {
                    {"Mandant", palette.Mandant},
                    {"Versandeinheit", palette.Versandeinheit},
                    {"BelegJahr", palette.Belegjahr}
                };
            var positionen = conn.SelectByClause<PalettenPosItem>(prms, trans);
            var gescanntePositions = GescanntePositionenData.Get(conn, trans, palette.Mandant, palette.Versandeinheit, palette.Belegjahr);
            var ladungstraegern = conn.SelectByClause<PalettenLadungstraegerItem>(prms, trans);
            var chargen = PalPosChargenData.Get(conn, trans, palette.Mandant, palette.Versandeinheit, palette.Belegjahr);
            var serien = conn.SelectByClause<PalettenPosSerienNrItem>(prms, trans);

            // AddRange adds to the list that is already there, while Get assigns a new list.
            palette.Ladungstraegern.AddRange(ladungstraegern);
            DistributeArtikeln(conn, trans, positionen);
            // Scanned quantities are merged here. Passing null on the next line makes
            // DistributeGescanntePositionen return early, so nothing is merged twice.
            DistributeGescanntePositions(positionen, gescanntePositions);
            DistributePositionen(palette, positionen, chargen, serien, null);
        }

        /// <summary>
        /// Each scanned row is merged into the first position with the same Versandeinheit,
        /// Belegjahr and StID. A row with no match is skipped.
        /// </summary>
        internal static void DistributeGescanntePositions(IEnumerable<PalettenPosItem> positions, IEnumerable<GescanntePositionItem> gescanntePositions)
        {
            foreach (var gpos in gescanntePositions)
            {
                var pos = positions.FirstOrDefault(p => p.Versandeinheit == gpos.Versandeinheit
                                                     && p.Belegjahr == gpos.Belegjahr && p.StID == gpos.StID);
                pos?.SetMenge(pos.ToMenge().Merge(gpos.ToMengePosition()));
            }
        }

        internal static void DistributeArtikeln(IDbConnection conn, IDbTransaction trans, IEnumerable<PalettenPosItem> positions)
        {
            // Returns on an empty list, where First below would throw.
            if (!positions.Any()) return;

            // Distinct is case-sensitive, so numbers that differ only in case are all sent to the
            // query.
            var artikelns = positions.Select(p => p.Artikelnummer).Distinct();

            // The Mandant is taken from the first position, and the article list is expanded by
            // Dapper into an IN list.
            var prms = new Dictionary<string, object>
            {
                {"Mandant", positions.First().Mandant},
                {"artikeln", artikelns}
            };
            var data = ArtikelData.Get(conn, trans, prms, "Mandant = @Mandant and Artikelnummer in @artikeln");
            foreach (var palPos in positions)
            {
                // The match ignores case through ToLower. A position whose article is not found
                // gets null.
                palPos.ArtikelItem = data.FirstOrDefault(a => a.Artikelnummer.ToLower() == palPos.Artikelnummer.ToLower());
            }
        }

    }
}
