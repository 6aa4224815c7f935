/*
 * Reads, writes and regenerates rows of abaWareneinsatzChargen through Dapper on a connection and
 * transaction the caller supplies. Each row links an output batch (KeyValue, built from article,
 * variant and batch) to an input batch (WEKeyValue) within one BelID. The Get overloads query
 * those rows and then attach their PPS feedback detail rows through
 * WareneinsatzChargenDetailsPpsData. The hierarchy queries walk the links through database table
 * functions and add article, batch and feedback columns for display. Rebuild drives the bulk path:
 * an optional delete, a detail rebuild, link inserts per feedback type, then quantity, share and
 * factor updates that must run in that order because each step reads the columns the previous one
 * wrote.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// All members are static and every statement runs on the caller's connection inside the
    /// caller's transaction. Most reads carry readuncommitted hints, so they can see rows that
    /// other transactions have not yet committed.
    /// </summary>
    public static class WareneinsatzChargenData
    {
        /// <summary>
        /// Table name that Save hands to SqlBuilder to build its upsert statement.
        /// </summary>
        private const string Table = "abaWareneinsatzChargen";
        private const string Clause = "Mandant = @Mandant and WareneinsatzID = @WareneinsatzID";

        /// <summary>
        /// Ueberladung.
        /// </summary>
        public static IEnumerable<WareneinsatzChargenItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // No BelID filter: every link row of the client is loaded, and each row then costs two
            // more detail queries in LoadDetails.
            string sql = "select * from abaWareneinsatzChargen with (readuncommitted) where Mandant = @Mandant";
            // Dapper's Query buffers by default, so the objects that LoadDetails fills are the
            // same ones returned to the caller.
            var wareneinsatzenItems = conn.Query<WareneinsatzChargenItem>(sql, new { Mandant = manId }, transaction: trans);
            LoadDetails(conn, trans, manId, wareneinsatzenItems);
            return wareneinsatzenItems;
        }

        /// <summary>
        /// Ueberladung.
        /// </summary>
        public static IEnumerable<WareneinsatzChargenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string keyValue, bool isWeKeyValue)
        {
            // isWeKeyValue chooses which side of the link keyValue is matched against: true
            // compares the input batch key WEKeyValue, false the output batch key KeyValue. Only
            // the column name is concatenated, and the value stays a parameter.
            string sql = "select * from abaWareneinsatzChargen with (readuncommitted) where Mandant = @Mandant and BelID in @BelIds and " + (isWeKeyValue ? "WEKeyValue" : "KeyValue") + " = @keyValue";
            // Dapper expands the BelIds array into one parameter per element for the in clause.
            var wareneinsatzenItems = conn.Query<WareneinsatzChargenItem>(sql, new { Mandant = manId, BelIds = belIds.ToArray(), keyValue = keyValue }, transaction: trans);
            LoadDetails(conn, trans, manId, wareneinsatzenItems);
            return wareneinsatzenItems;
        }

        /// <summary>
        /// Ueberladung.
        /// </summary>
        public static IEnumerable<WareneinsatzChargenItem> Get(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string keyValue, string weKeyValue)
        {
            // Both keys must match, so the result holds only the links between one specific output
            // batch and one specific input batch within the given BelIDs.
            string sql = "select * from abaWareneinsatzChargen with (readuncommitted) where Mandant = @Mandant and BelID in @BelIds and KeyValue = @keyValue and WEKeyValue = @weKeyValue";
            var wareneinsatzenItems = conn.Query<WareneinsatzChargenItem>(sql, new { Mandant = manId, BelIds = belIds.ToArray(), keyValue = keyValue, weKeyValue = weKeyValue }, transaction: trans);
            LoadDetails(conn, trans, manId, wareneinsatzenItems);
            return wareneinsatzenItems;
        }

        /// <summary>
        /// Returns the link tree that abaRvbWareneinsatzChargenIn builds from keyValue to the depth
        /// ebene, with article, variant text, expiry date and release status for both batches of
        /// each link. The inner joins on ELBELORChargen and ELBELORArtikel drop any link whose
        /// batch or article row is missing. The variant texts are left joined and may come back
        /// null.
        /// </summary>
        public static IEnumerable<WareneinsatzChargenHierarchieItem> GetHierarchieIn(IDbConnection conn, IDbTransaction trans, short manId, string keyValue, short ebene)
        {
            // ID is a row number ordered by KeyValue, not a table key. The first cross apply
            // splits LevelIndex at each dot through an XML node list, converts every segment to
            // int to drop leading zeros, and rejoins the segments, with STUFF cutting the leading
            // dot, so '0.001.002' becomes '0.1.2'. The second cross apply strips a leading '0.' to
            // give Ebene, so that example yields '1.2', while a bare '0' stays '0'. The outer
            // apply takes the MA detail with the highest RueckmeldungID for the input batch.
            string sql = "SELECT ROW_NUMBER() OVER(ORDER BY w.KeyValue ASC) AS ID, w.*, x.Ebene, "
                + "ELBELORArtikel.Matchcode, ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis, ELBELORArtikel.Warennummer, vat.AuspraegungText, FmChargen.Verfallsdatum, FmChargen.abaFreigabeStatus as FreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, FmChargen.abaFreigabeStatus, 1) as FreigabeStatusShow, "
                + "ELBELORArtikelWE.Matchcode AS WEMatchcode, ELBELORArtikelWE.Basismengeneinheit AS WEBasismengeneinheit, ELBELORArtikelWE.DezimalstellenBasis AS WEDezimalstellenBasis, ELBELORArtikelWE.Warennummer AS WEWarennummer, vatWE.AuspraegungText AS WEAuspraegungText, WeChargen.Verfallsdatum AS WEVerfallsdatum, WeChargen.abaFreigabeStatus AS WEFreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, WeChargen.abaFreigabeStatus, 1) AS WEFreigabeStatusShow, weInfo.WEMeldung AS Bemerkungen, weInfo.WEDatum AS Datum "
                + "FROM abaRvbWareneinsatzChargenIn(@Mandant, @keyValue, @ebene) w "
                + "CROSS APPLY(SELECT LevelIndexClean = STUFF((SELECT '.' + CONVERT(varchar(20), TRY_CONVERT(int, T.N.value('.', 'varchar(20)'))) FROM(SELECT CAST('<x><i>' + "
                + "                                                                                                           REPLACE(w.LevelIndex, '.', '</i><i>') + '</i></x>' AS xml) AS X) AS A CROSS APPLY A.X.nodes('/x/i') AS T(N) FOR XML PATH(''), TYPE).value('.', 'varchar(max)'), 1, 1, '')) s "
                + "CROSS APPLY(SELECT Ebene = CASE WHEN s.LevelIndexClean LIKE '0.%' THEN STUFF(s.LevelIndexClean, 1, 2, '') ELSE s.LevelIndexClean END) x "
                + "INNER JOIN ELBELORChargen as FmChargen with(readuncommitted)  on FmChargen.Mandant = w.Mandant and FmChargen.Artikel = w.Artikelnummer and FmChargen.AuspraegungID = w.AuspraegungID and FmChargen.Charge = w.Charge "
                + "INNER JOIN ELBELORChargen as WeChargen with(readuncommitted)  on WeChargen.Mandant = w.Mandant and WeChargen.Artikel = w.WEArtikelnummer and WeChargen.AuspraegungID = w.WEAuspraegungID and WeChargen.Charge = w.WECharge "
                + "INNER JOIN ELBELORArtikel ON ELBELORArtikel.Mandant = w.Mandant AND ELBELORArtikel.Artikelnummer = w.Artikelnummer "
                + "INNER JOIN ELBELORArtikel AS ELBELORArtikelWE ON ELBELORArtikelWE.Mandant = w.Mandant AND ELBELORArtikelWE.Artikelnummer = w.WEArtikelnummer "
                + "LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vat ON vat.Mandant = w.Mandant AND vat.AuspraegungID = w.AuspraegungID "
                + "LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vatWE ON vatWE.Mandant = w.Mandant AND vatWE.AuspraegungID = w.WEAuspraegungID "
                + "OUTER APPLY(SELECT TOP (1) wecma.Datum AS WEDatum, r.Meldung AS WEMeldung "
                + "             FROM dbo.abaWareneinsatzChargenDetailsMA AS wecma "
                + "             LEFT JOIN dbo.ELBELORPpsRueckmeldungen AS r ON r.Mandant = wecma.Mandant AND r.RueckmeldungID = wecma.RueckmeldungID "
                + "             WHERE wecma.Mandant = w.Mandant AND wecma.BelID = w.BelID AND wecma.KeyValue = w.WEKeyValue "
                + "             ORDER BY wecma.RueckmeldungID DESC) AS weInfo "
                + "ORDER BY w.LevelIndex";
            // The ebene argument goes only to the table function. The Ebene column in the result
            // is the cleaned LevelIndex string, not that number.
            return conn.Query<WareneinsatzChargenHierarchieItem>(sql, new { Mandant = manId, keyValue = keyValue, ebene = ebene }, transaction: trans);
        }

        /// <summary>
        /// Same columns, joins and LevelIndex cleaning as GetHierarchieIn, but the tree comes from
        /// abaRvbWareneinsatzChargenOut and starts at the input batch key weKeyValue. Any change to
        /// the column list or the cleaning has to be made in both queries.
        /// </summary>
        public static IEnumerable<WareneinsatzChargenHierarchieItem> GetHierarchieOut(IDbConnection conn, IDbTransaction trans, short manId, string weKeyValue, short ebene)
        {
            // Rows are ordered by the raw LevelIndex text while ID is numbered by KeyValue, so the
            // IDs are not sequential in the returned order.
            string sql = "SELECT ROW_NUMBER() OVER(ORDER BY w.KeyValue ASC) AS ID, w.*, x.Ebene, "
                + "ELBELORArtikel.Matchcode, ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis, ELBELORArtikel.Warennummer, vat.AuspraegungText, FmChargen.Verfallsdatum, FmChargen.abaFreigabeStatus as FreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, FmChargen.abaFreigabeStatus, 1) as FreigabeStatusShow, "
                + "ELBELORArtikelWE.Matchcode AS WEMatchcode, ELBELORArtikelWE.Basismengeneinheit AS WEBasismengeneinheit, ELBELORArtikelWE.DezimalstellenBasis AS WEDezimalstellenBasis, ELBELORArtikelWE.Warennummer AS WEWarennummer, vatWE.AuspraegungText AS WEAuspraegungText, WeChargen.Verfallsdatum AS WEVerfallsdatum, WeChargen.abaFreigabeStatus AS WEFreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, WeChargen.abaFreigabeStatus, 1) AS WEFreigabeStatusShow, weInfo.WEMeldung AS Bemerkungen, weInfo.WEDatum AS Datum "
                + "FROM abaRvbWareneinsatzChargenOut(@Mandant, @weKeyValue, @ebene) w "
                + "CROSS APPLY(SELECT LevelIndexClean = STUFF((SELECT '.' + CONVERT(varchar(20), TRY_CONVERT(int, T.N.value('.', 'varchar(20)'))) FROM(SELECT CAST('<x><i>' + "
                + "                                                                                                           REPLACE(w.LevelIndex, '.', '</i><i>') + '</i></x>' AS xml) AS X) AS A CROSS APPLY A.X.nodes('/x/i') AS T(N) FOR XML PATH(''), TYPE).value('.', 'varchar(max)'), 1, 1, '')) s "
                + "CROSS APPLY(SELECT Ebene = CASE WHEN s.LevelIndexClean LIKE '0.%' THEN STUFF(s.LevelIndexClean, 1, 2, '') ELSE s.LevelIndexClean END) x "
                + "INNER JOIN ELBELORChargen as FmChargen with(readuncommitted)  on FmChargen.Mandant = w.Mandant and FmChargen.Artikel = w.Artikelnummer and FmChargen.AuspraegungID = w.AuspraegungID and FmChargen.Charge = w.Charge "
                + "INNER JOIN ELBELORChargen as WeChargen with(readuncommitted)  on WeChargen.Mandant = w.Mandant and WeChargen.Artikel = w.WEArtikelnummer and WeChargen.AuspraegungID = w.WEAuspraegungID and WeChargen.Charge = w.WECharge "
                + "INNER JOIN ELBELORArtikel ON ELBELORArtikel.Mandant = w.Mandant AND ELBELORArtikel.Artikelnummer = w.Artikelnummer "
                + "INNER JOIN ELBELORArtikel AS ELBELORArtikelWE ON ELBELORArtikelWE.Mandant = w.Mandant AND ELBELORArtikelWE.Artikelnummer = w.WEArtikelnummer "
                + "LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vat ON vat.Mandant = w.Mandant AND vat.AuspraegungID = w.AuspraegungID "
                + "LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vatWE ON vatWE.Mandant = w.Mandant AND vatWE.AuspraegungID = w.WEAuspraegungID "
                + "OUTER APPLY(SELECT TOP (1) wecma.Datum AS WEDatum, r.Meldung AS WEMeldung "
                + "             FROM dbo.abaWareneinsatzChargenDetailsMA AS wecma "
                + "             LEFT JOIN dbo.ELBELORPpsRueckmeldungen AS r ON r.Mandant = wecma.Mandant AND r.RueckmeldungID = wecma.RueckmeldungID "
                + "             WHERE wecma.Mandant = w.Mandant AND wecma.BelID = w.BelID AND wecma.KeyValue = w.WEKeyValue "
                + "             ORDER BY wecma.RueckmeldungID DESC) AS weInfo "
                + "ORDER BY w.LevelIndex";
            return conn.Query<WareneinsatzChargenHierarchieItem>(sql, new { Mandant = manId, weKeyValue = weKeyValue, ebene = ebene }, transaction: trans);
        }

        /// <summary>
        /// Returns distinct (Mandant, BelID, KeyValue, WEKeyValue) combinations taken from the
        /// detail tables, not rows of abaWareneinsatzChargen. Each FM detail key of a BelID is
        /// paired with each input key that has MA details in the same BelID. Only those four
        /// properties are set by this query: WareneinsatzID, the quantities and the detail lists
        /// are not read.
        /// </summary>
        public static IEnumerable<WareneinsatzChargenItem> GetChargenWareneinsatzByRueckmeldung(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, int rueckmeldungId, WareneinsatzChargePpsRueckmeldungTyp wareneinsatzChargePpsRueckmeldungTyp)
        {
            // The outer where requires wMA.BelID = wFM.BelID, so the cross join acts as a join per
            // BelID. The MA side is grouped by BelID and KeyValue first, so an input key appears
            // once per BelID however many MA detail rows it has.
            string sql = "with KeyValues(Mandant, BelID, KeyValue, WEKeyValue) as " +
                " ( " +
                "  select wFM.Mandant, wFM.BelID, wFM.KeyValue, wMA.KeyValue as WEKeyValue " +
                "   from abaWareneinsatzChargenDetailsFM wFM with (readuncommitted) " +
                "  cross join (" +
                "      select wMA.BelID, wMA.KeyValue, SUM(wMA.Menge) as MengeMA from abaWareneinsatzChargenDetailsMA wMA with (readuncommitted) " +
                "      where wMA.Mandant = @Mandant and wMA.BelID in @BelIds";
            // A positive rueckmeldungId filters only the side that matches the type: material
            // filters the MA input rows here, and Fertigmeldung filters the FM output rows below.
            // Any other type, or an id of zero or less, leaves both sides unfiltered. Example:
            // type material with id 42 keeps every FM output key of the BelIDs but only the input
            // keys booked by feedback 42.
            if (wareneinsatzChargePpsRueckmeldungTyp == WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial && rueckmeldungId > 0)
            {
                sql += " and wMA.RueckmeldungID = @rueckmeldungId";
            }

            sql += " group by wMA.BelID, wMA.KeyValue " +
                " ) wMA where wFM.Mandant = @Mandant and wFM.BelId in @BelIds and wMA.BelID = wFM.BelID";

            if (wareneinsatzChargePpsRueckmeldungTyp == WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung && rueckmeldungId > 0)
            {
                sql += " and wFM.RueckmeldungID = @rueckmeldungId";
            }

            // Grouping on the four key columns collapses duplicates when several FM detail rows
            // share a KeyValue.
            sql += " group by wFM.Mandant, wFM.BelID, wFM.KeyValue, wMA.KeyValue"
                + ")" +
                "select * from KeyValues";

            // rueckmeldungId is always passed as a parameter, even when no filter was appended and
            // the statement does not reference it.
            var items = conn.Query<WareneinsatzChargenItem>(sql, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray(),
                rueckmeldungId
            }, transaction: trans);
            return items;
        }

        /// <summary>
        /// Speichert das gesamte Objekt.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, WareneinsatzChargenItem item, string userName, bool deepSave)
        {
            // The zero check below reads MengeFM and MengeMA after RefreshMengen has run, so that
            // call must stay first.
            item.RefreshMengen();
            // A link with neither FM nor MA quantity is not kept. It is deleted together with the
            // detail rows in its lists instead of being written, and deepSave has no effect in
            // that case.
            if (item.MengeFM == 0 && item.MengeMA == 0)
            {
                Delete(conn, trans, item);
            }
            else
            {
                // SqlBuilder builds the upsert text for Table, keyed by Clause, and Dapper binds
                // its parameters from the item's properties.
                string sql = SqlBuilder.GetSqlUpsertString<WareneinsatzChargenItem>(conn, trans, Table, Clause, null, null, false);

                // A positive WareneinsatzID sends the statement as is. Otherwise the identity that
                // the insert generates is read back through SCOPE_IDENTITY and stored on the item,
                // so a later Save of the same object takes this first branch with that id.
                if (item.WareneinsatzID > 0)
                    conn.Execute(sql, item, trans);
                else
                {
                    sql += "; select SCOPE_IDENTITY();";
                    item.WareneinsatzID = conn.ExecuteScalar<int>(sql, item, trans);
                }

                // Without deepSave only the link row is written, and the FM and material detail
                // lists are not saved.
                if (!deepSave)
                    return;

                // Each detail list is saved under its own feedback type: FM details as
                // Fertigmeldung, material details as Material. Swapping the types would file the
                // rows under the wrong kind.
                foreach (WareneinsatzChargenDetailsPpsItem detailsFertigmeldung in item.PpsDetailsFertigmeldungen)
                    WareneinsatzChargenDetailsPpsData.Save(conn, trans, detailsFertigmeldung, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung);

                foreach (WareneinsatzChargenDetailsPpsItem detailsMaterial in item.PpsDetailsMaterial)
                    WareneinsatzChargenDetailsPpsData.Save(conn, trans, detailsMaterial, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial);
            }
        }

        /// <summary>
        /// Loescht alle Zeilen zum Mandant und BelIds.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds)
        {
            // Detail rows of both types are deleted before the link rows. An empty belIds set
            // removes the BelID condition below, so every link row of the client is deleted. The
            // detail deletes receive that same set together with an empty RueckmeldungID set.
            WareneinsatzChargenDetailsPpsData.Delete(conn, trans, manId, belIds, new HashSet<int>(), WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung);
            WareneinsatzChargenDetailsPpsData.Delete(conn, trans, manId, belIds, new HashSet<int>(), WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial);
            string sql = "delete abaWareneinsatzChargen where Mandant = @Mandant " + (belIds.Count > 0 ? " and BelID in @BelIds" : "");
            conn.Execute(sql, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray()
            }, transaction: trans);
        }

        /// <summary>
        /// Removes one link. For every FM and material detail in the item's lists, it deletes the
        /// detail rows of the item's BelID and that detail's RueckmeldungID, then deletes the link
        /// row itself. Detail rows that are not in the lists are not touched.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, WareneinsatzChargenItem item)
        {
            foreach (WareneinsatzChargenDetailsPpsItem detailsFertigmeldung in item.PpsDetailsFertigmeldungen)
                WareneinsatzChargenDetailsPpsData.Delete(conn, trans, detailsFertigmeldung.Mandant, new HashSet<int>() { item.BelID }, new HashSet<int>() { detailsFertigmeldung.RueckmeldungID }, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung);

            foreach (WareneinsatzChargenDetailsPpsItem detailsMaterial in item.PpsDetailsMaterial)
                WareneinsatzChargenDetailsPpsData.Delete(conn, trans, detailsMaterial.Mandant, new HashSet<int>() { item.BelID }, new HashSet<int>() { detailsMaterial.RueckmeldungID }, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial);

            // Same condition as Clause. Dapper reads Mandant and WareneinsatzID from the item, so
            // this step needs the id that Save assigned.
            string sql = "delete abaWareneinsatzChargen where Mandant = @Mandant and WareneinsatzID = @WareneinsatzID";
            conn.Execute(sql, item, transaction: trans);

        }

        /// <summary>
        /// Loescht alle Zeilen zum Mandant und BelID.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string weKeyValue)
        {
            // Only link rows are removed here, and the detail rows stay. The BelID condition is
            // always present, unlike in the overload above. A null, empty or whitespace weKeyValue
            // drops the WEKeyValue condition, so every link of the given BelIDs goes.
            string sql = "delete abaWareneinsatzChargen where Mandant = @Mandant and BelID in @BelIds";
            if (!String.IsNullOrWhiteSpace(weKeyValue))
            {
                sql += " and WEKeyValue = @weKeyValue";
            }

            conn.Execute(sql, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray(),
                weKeyValue = weKeyValue
            }, transaction: trans);
        }

        /// <summary>
        /// Rebuilds every BelID of the client, because the empty set removes all BelID filters, and
        /// it always rebuilds the PPS details.
        /// </summary>
        public static void Rebuild(IDbConnection conn, IDbTransaction trans, short manId, string benutzer, bool rebuildComplete)
        {
            Rebuild(conn, trans, manId, new HashSet<int>(), true, benutzer, rebuildComplete);
        }

        /// <summary>
        /// Regenerates links and their quantities for the given BelIDs, or for the whole client
        /// when belIds is empty. Without rebuildComplete the existing links stay and only missing
        /// pairs are inserted, but the quantity updates still recompute every link in scope. Order
        /// matters: the detail rebuild before the sums, the FM sums before the share, the share
        /// before MengeMA, and both quantities before Faktor.
        /// </summary>
        public static void Rebuild(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, bool rebuildPpsEntries, string benutzer, bool rebuildComplete)
        {
            if (rebuildComplete)
                Delete(conn, trans, manId, belIds);

            if (rebuildPpsEntries)
                WareneinsatzChargenDetailsPpsData.Rebuild(conn, trans, manId, belIds);

            // Links from Fertigmeldung feedback are inserted first, then links from Verschnitt
            // feedback. The second pass skips, through its not-exists check, any pair the first
            // pass already inserted.
            RebuildWareneinsatzIntern(conn, trans, manId, belIds, benutzer, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung);
            RebuildWareneinsatzIntern(conn, trans, manId, belIds, benutzer, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypVerschnitt);

            // MengeFM sums the FM details of the link's output key, and MengeFMGesamt sums all FM
            // details of the BelID. The second statement turns them into a percentage share, which
            // is 0 when the total is 0. Example: 30 of 120 gives a share of about 25. That
            // statement reads the sums just written, so it must follow them.
            string sqlFm = "update w set MengeFM = isnull((select SUM(wFM.Menge) from abaWareneinsatzChargenDetailsFM wFM with (readuncommitted) where wFM.Mandant = w.Mandant and wFM.KeyValue = w.KeyValue and wFM.BelID = w.BelID), 0), MengeFMGesamt = isnull((select SUM(wFM.Menge) from abaWareneinsatzChargenDetailsFM wFM with (readuncommitted) where wFM.Mandant = w.Mandant and wFM.BelID = w.BelID), 0) from abaWareneinsatzChargen w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "") + "; " +
                "update w set ProzAnteilMengeFM = " +
                "case isnull(MengeFMGesamt, 0) when 0 then 0 else CAST(100 AS DECIMAL(10,2)) / MengeFMGesamt * MengeFM end " +
                "from abaWareneinsatzChargen w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "") + ";";
            conn.Execute(sqlFm, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray()
            }, transaction: trans);

            // MengeMAGesamt is the MA sum of the input key in the BelID. MengeMA scales that same
            // sum by the share: an MA sum of 80 with a share of 25 gives a MengeMA of about 20.
            // This depends on ProzAnteilMengeFM, which the previous batch filled.
            string sqlMA = "update w set MengeMAGesamt = isnull((select SUM(wMA.Menge) from abaWareneinsatzChargenDetailsMA wMA with (readuncommitted) where wMA.Mandant = w.Mandant and wMA.KeyValue = w.WEKeyValue and wMA.BelID = w.BelID), 0) " +
                ", MengeMA = isnull((select SUM(wMA.Menge) from abaWareneinsatzChargenDetailsMA wMA with (readuncommitted) " +
                " where wMA.Mandant = w.Mandant and wMA.KeyValue = w.WEKeyValue and wMA.BelID = w.BelID), 0) / CAST(100 AS DECIMAL(10,2)) * ProzAnteilMengeFM from abaWareneinsatzChargen w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "") + "";
            conn.Execute(sqlMA, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray()
            }, transaction: trans);

            // Faktor is the input quantity per output quantity, and it is 0 when MengeFM is 0 or
            // null. In the example, 20 / 30 gives about 0.67.
            string sqlFaktor = "update w set Faktor = case when isnull(MengeFM, 0) = 0 then 0 else isnull(MengeMA, 0) / MengeFM end " +
                " from abaWareneinsatzChargen w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "") + "";
            conn.Execute(sqlFaktor, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray()
            }, transaction: trans);
        }

        /// <summary>
        /// Inserts the missing links for one feedback type. Every batch booked by a feedback of
        /// that type in a BelID is paired with every material batch of the same BelID. The material
        /// side is grouped per article, variant and batch, with its earliest start date and summed
        /// quantity.
        /// </summary>
        private static void RebuildWareneinsatzIntern(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string benutzer, WareneinsatzChargePpsRueckmeldungTyp rueckmeldungTyp)
        {
            // KeyValue and WEKeyValue join article, variant id and batch with '::': article A100,
            // variant 3 and batch CH01 give 'A100::3::CH01'. The sums in Rebuild match these keys
            // against the KeyValue column of the detail tables. MitAufloesenWareneinsatz is 0 when
            // both sides are the same batch or when either summed quantity is negative, and -1
            // otherwise. Datum is the earliest material start date.
            string sql = "insert into " +
                " abaWareneinsatzChargen (Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, WEArtikelnummer, WEAuspraegungID, WECharge, WEKeyValue, MitAufloesenWareneinsatz, StatusDatum, StatusBearbeiter, Datum) " +
                " select distinct r.Mandant, r.BelID, r.Artikelnummer, r.AuspraegungID, rc.Charge, " +
                " CONVERT(varchar(max), r.Artikelnummer + '::' + convert(varchar(10), r.AuspraegungID) + '::' + rc.Charge) as KeyValue, " +
                " rMA.Artikelnummer AS WEArtikelnummer, rMA.AuspraegungID AS WEAuspraegungID, rMA.Charge AS WECharge, CONVERT(varchar(max), rMA.Artikelnummer + '::' + convert(varchar(10), rMA.AuspraegungID) + '::' + rMA.Charge) as WEKeyValue, " +
                " case      " +
                "  when r.Artikelnummer = rMA.Artikelnummer and r.AuspraegungID = rMA.AuspraegungID and rc.Charge = rMA.Charge then 0 " +
                "  when SUM(r.Menge) < 0 or SUM(rMA.Menge) < 0 then 0      " +
                "  else -1 " +
                " end as MitAufloesenWareneinsatz, GetDate(), @benutzer, MIN(rMA.DAtum) AS Datum " +
                " from ELBELORPpsRueckmeldungen r with (readuncommitted) " +
                " inner join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) on rc.Mandant = r.Mandant and rc.RueckmeldungID = r.RueckmeldungID " +
                " inner join " +
                " (select distinct r.Mandant, r.BelId, r.Artikelnummer, r.AuspraegungID, rc.Charge, MIN(r.DatumZeitStart) AS Datum, SUM(rc.Menge) AS Menge " +
                " from ELBELORPpsRueckmeldungen r with (readuncommitted) " +
                " inner join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) on rc.Mandant = r.Mandant and rc.RueckmeldungID = r.RueckmeldungID" +
                string.Format(" where r.typ = {0} and r.Mandant = @Mandant {1}",
                    (short)WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial,
                    (belIds.Count > 0 ? " and r.BelID in @BelIds" : "")
                ) +
                " group by r.Mandant, r.BelId, r.Artikelnummer, r.AuspraegungID, rc.Charge " +
                " ) rMA on r.Mandant = rMA.Mandant and r.BelID = rMA.BelID " +
                " where r.typ = @rueckmeldungTyp and r.Mandant = @Mandant " + (belIds.Count > 0 ? " and r.BelID in @BelIds" : "");

            // For Verschnitt feedback, an output batch that also appears as material feedback for
            // the same BelID, article, variant and batch is left out, so such a batch gets no
            // Verschnitt link.
            if (rueckmeldungTyp == WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypVerschnitt)
            {
                sql += " and not exists (select 1 from ELBELORPpsRueckmeldungen rSub " +
                    "   inner join ELBELORPpsRueckmeldungenChargen rcSub on rcSub.Mandant = rSub.Mandant and rcSub.RueckmeldungID = rSub.RueckmeldungID " +
                    "   where rSub.Mandant = r.Mandant AND rSub.BelID = r.BelID AND rSub.Artikelnummer = r.Artikelnummer AND rSub.AuspraegungID = r.AuspraegungID" +
                    string.Format("   and rcSub.Charge = rc.Charge AND rSub.Typ = {0}",
                        (short)WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial
                    ) + "   )";
            }

            // Pairs that already have a link row are skipped. This keeps a rebuild without a prior
            // delete from duplicating rows, and keeps the Verschnitt pass from repeating the
            // Fertigmeldung pass. The group by collapses several feedback rows of the same pair
            // into one inserted row.
            sql += " and not exists (select 1 from abaWareneinsatzChargen w with (readuncommitted) where w.Mandant = r.Mandant and w.BelID = r.BelID " +
                " and w.Artikelnummer = r.Artikelnummer and w.AuspraegungID = r.AuspraegungID and w.Charge = rc.Charge" +
                "                 and w.WEArtikelnummer = rMA.Artikelnummer and w.WEAuspraegungID = rMa.AuspraegungID and w.WECharge = rMa.Charge) group by r.Mandant, r.BelID, r.Artikelnummer, r.AuspraegungID, rc.Charge, rMA.Artikelnummer, rMA.AuspraegungID, rMA.Charge order by r.Artikelnummer";
            // The requested type reaches r.typ as a parameter, while the material type is written
            // into the text as its short value.
            conn.Execute(sql, new
            {
                Mandant = manId,
                BelIds = belIds.ToArray(),
                benutzer = benutzer,
                rueckmeldungTyp = rueckmeldungTyp
            }, transaction: trans);
        }

        /// <summary>
        /// Both loads run per item: each item triggers two detail queries, one per feedback type.
        /// </summary>
        private static void LoadDetails(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<WareneinsatzChargenItem> items)
        {
            foreach (var item in items)
                LoadDetails(conn, trans, manId, item);
        }

        private static void LoadDetails(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzChargenItem item)
        {
            // AddRange appends, so loading the same item twice would list its details twice.
            item.PpsDetailsFertigmeldungen.AddRange(WareneinsatzChargenDetailsPpsData.Get(conn, trans, manId, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung, new HashSet<int>() { item.BelID }, item.KeyValue));
            // FM details are loaded only for this link's output batch key, material details only
            // for its input batch key.
            item.PpsDetailsMaterial.AddRange(WareneinsatzChargenDetailsPpsData.Get(conn, trans, manId, WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial, new HashSet<int>() { item.BelID }, item.WEKeyValue));
        }
    }

    /// <summary>
    /// Result row of GetHierarchieIn and GetHierarchieOut. The link columns come from the table
    /// functions and the rest from the joins. Dapper maps by column name, so a renamed property or
    /// column alias leaves that property at its default without an error.
    /// </summary>
    public class WareneinsatzChargenHierarchieItem
    {
        /// <summary>
        /// Row number ordered by KeyValue, unique only within one result.
        /// </summary>
        public int ID { get; set; }
        public int? WareneinsatzID { get; set; }
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Charge { get; set; }
        public string KeyValue { get; set; }
        public decimal MengeFM { get; set; }
        public string WEArtikelnummer { get; set; }
        public int WEAuspraegungID { get; set; }
        public string WECharge { get; set; }
        public string WEKeyValue { get; set; }
        public decimal MengeMA { get; set; }
        public float? Faktor { get; set; }
        public float? FaktorToFirstLevel { get; set; }
        public string KeyValueFirstLevel { get; set; }
        public string KeyValueLevel { get; set; }
        public short? Level { get; set; }
        public string LevelIndex { get; set; }
        public bool? MitAufloesenWareneinsatz { get; set; }
        /// <summary>
        /// Cleaned LevelIndex with leading zeros removed and any leading '0.' stripped, for example
        /// '1.2'.
        /// </summary>
        public string Ebene { get; set; }
        public string Matchcode { get; set; }
        public string AuspraegungText { get; set; }
        public string Warennummer { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public int DezimalstellenBasis { get; set; }
        public string Basismengeneinheit { get; set; }
        /// <summary>
        /// Raw release status of the output batch. FreigabeStatusShow holds its text from
        /// abaGetFreigabeStatusBezeichnung.
        /// </summary>
        public int FreigabeStatus { get; set; }
        public string FreigabeStatusShow { get; set; }
        public string WEMatchcode { get; set; }
        public string WEAuspraegungText { get; set; }
        public string WEWarennummer { get; set; }
        public int WEDezimalstellenBasis { get; set; }
        public string WEBasismengeneinheit { get; set; }
        public DateTime? WEVerfallsdatum { get; set; }
        public int WEFreigabeStatus { get; set; }
        public string WEFreigabeStatusShow { get; set; }
        /// <summary>
        /// Date of the MA detail with the highest RueckmeldungID for the input batch.
        /// </summary>
        public DateTime Datum { get; set; }
        /// <summary>
        /// Message of the feedback behind that same MA detail.
        /// </summary>
        public string Bemerkungen { get; set; }
        public byte[] Timestamp { get; set; }
    }
}
