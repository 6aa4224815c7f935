/*
 * Reads, writes and recomputes rows of abaWareneinsatzSeriennummern. Each row pairs a
 * finished-good serial key (KeyValue) with a material serial key (WEKeyValue) inside one BelID of
 * a Mandant. The Get overloads load rows and then attach their PPS feedback details through
 * WareneinsatzSeriennummernDetailsPpsData, while Save and the item Delete write or remove those
 * details together with the row. The hierarchy queries read table-valued functions and add
 * article, serial, variant text and latest-feedback data to each node. Rebuild regenerates rows
 * from PPS feedback records and then derives quantities, shares and factors in a fixed sequence of
 * updates on the caller's connection and transaction.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Seriennummern;

public static class WareneinsatzSeriennummernData
{
    private const string Table = "abaWareneinsatzSeriennummern";
    /// <summary>
    /// Key condition handed to SqlBuilder for the upsert in Save; the single-item Delete repeats
    /// the same condition inline, so both must change together.
    /// </summary>
    private const string Clause = "Mandant = @Mandant and WareneinsatzID = @WareneinsatzID";

    /// <summary>
    /// Loads every row of the Mandant with no further filter, then LoadDetails issues two detail
    /// queries per row. Dapper's Query buffers by default, so the objects LoadDetails fills are the
    /// ones returned.
    /// </summary>
    public static IEnumerable<WareneinsatzSeriennummernItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
    {
        var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant";
        var list = conn.Query<WareneinsatzSeriennummernItem>(sql, new { Mandant = manId }, trans);
        LoadDetails(conn, trans, manId, list);
        return list;
    }
    /// <summary>
    /// The flag only picks the column that keyValue is compared with: WEKeyValue when true,
    /// KeyValue when false. Only the column name is spliced into the SQL; the value stays a
    /// parameter, and Dapper expands BelIds into an IN list.
    /// </summary>
    public static IEnumerable<WareneinsatzSeriennummernItem> Get(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string keyValue, bool isWeKeyValue)
    {
        var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant and BelID in @BelIds and {(isWeKeyValue ? "WEKeyValue" : "KeyValue")} = @keyValue";
        var list = conn.Query<WareneinsatzSeriennummernItem>(sql, new { Mandant = manId, BelIds = belIds, keyValue }, trans);
        LoadDetails(conn, trans, manId, list);
        return list;
    }
    /// <summary>
    /// Matches both sides of the pair at once, so it returns the rows of one finished-good/material
    /// combination within the given BelIDs.
    /// </summary>
    public static IEnumerable<WareneinsatzSeriennummernItem> Get(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string keyValue, string weKeyValue)
    {
        var sql = $"select * from {Table} with (readuncommitted) where Mandant = @Mandant and BelID in @BelIds and KeyValue = @keyValue and WEKeyValue = @weKeyValue";
        var list = conn.Query<WareneinsatzSeriennummernItem>(sql, new { Mandant = manId, BelIds = belIds, keyValue, weKeyValue }, trans);
        LoadDetails(conn, trans, manId, list);
        return list;
    }

    /// <summary>
    /// Walks the tree returned by abaRvbWareneinsatzSeriennummernIn from keyValue with depth
    /// argument ebene. Detail lists are not loaded for these nodes.
    /// </summary>
    public static IEnumerable<WareneinsatzSeriennummernHierarchieItem> GetHierarchieIn(IDbConnection conn, IDbTransaction trans, short manId, string keyValue, short ebene)
    {
        // Ebene is LevelIndex with each dot-separated part converted to int and a leading "0."
        // stripped, e.g. "0.01.002" becomes "0.1.2" and then "1.2". The INNER joins drop nodes
        // without a matching serial or article record, and variant texts are optional. OUTER APPLY
        // takes the MA detail with the highest RueckmeldungID for the BelID and WEKeyValue as
        // Datum and Bemerkungen. ID is a row number by KeyValue, while the output order follows
        // the raw LevelIndex string.
        var sql = $@"SELECT ROW_NUMBER() OVER(ORDER BY w.KeyValue ASC) AS ID, w.*, x.Ebene, ELBELORArtikel.Matchcode, ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis, ELBELORArtikel.Warennummer, vat.AuspraegungText, FmSeriennummern.Verfallsdatum, FmSeriennummern.abaFreigabeStatus as FreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, FmSeriennummern.abaFreigabeStatus, 1) as FreigabeStatusShow, ELBELORArtikelWE.Matchcode AS WEMatchcode, ELBELORArtikelWE.Basismengeneinheit AS WEBasismengeneinheit, ELBELORArtikelWE.DezimalstellenBasis AS WEDezimalstellenBasis, ELBELORArtikelWE.Warennummer AS WEWarennummer, vatWE.AuspraegungText AS WEAuspraegungText, WeSeriennummern.Verfallsdatum AS WEVerfallsdatum, WeSeriennummern.abaFreigabeStatus AS WEFreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, WeSeriennummern.abaFreigabeStatus, 1) AS WEFreigabeStatusShow, weInfo.WEMeldung AS Bemerkungen, weInfo.WEDatum AS Datum FROM abaRvbWareneinsatzSeriennummernIn(@Mandant, @keyValue, @ebene) w CROSS APPLY(SELECT LevelIndexClean = STUFF((SELECT '.' + CONVERT(varchar(20), TRY_CONVERT(int, T.N.value('.', 'varchar(20)'))) FROM(SELECT CAST('<x><i>' +                            REPLACE(w.LevelIndex, '.', '</i><i>') + '</i></x>' AS xml) AS X) AS A CROSS APPLY A.X.nodes('/x/i') AS T(N) FOR XML PATH(''), TYPE).value('.', 'varchar(max)'), 1, 1, '')) s CROSS APPLY(SELECT Ebene = CASE WHEN s.LevelIndexClean LIKE '0.%' THEN STUFF(s.LevelIndexClean, 1, 2, '') ELSE s.LevelIndexClean END) x INNER JOIN abaSeriennummern as FmSeriennummern with(readuncommitted)  on FmSeriennummern.Mandant = w.Mandant and FmSeriennummern.Artikelnummer = w.Artikelnummer and FmSeriennummern.AuspraegungID = w.AuspraegungID and FmSeriennummern.Seriennummer = w.Seriennummer INNER JOIN abaSeriennummern as WeSeriennummern with(readuncommitted)  on WeSeriennummern.Mandant = w.Mandant and WeSeriennummern.Artikelnummer = w.WEArtikelnummer and WeSeriennummern.AuspraegungID = w.WEAuspraegungID and WeSeriennummern.Seriennummer = w.WESeriennummer INNER JOIN ELBELORArtikel ON ELBELORArtikel.Mandant = w.Mandant AND ELBELORArtikel.Artikelnummer = w.Artikelnummer INNER JOIN ELBELORArtikel AS ELBELORArtikelWE ON ELBELORArtikelWE.Mandant = w.Mandant AND ELBELORArtikelWE.Artikelnummer = w.WEArtikelnummer LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vat ON vat.Mandant = w.Mandant AND vat.AuspraegungID = w.AuspraegungID LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vatWE ON vatWE.Mandant = w.Mandant AND vatWE.AuspraegungID = w.WEAuspraegungID OUTER APPLY(SELECT TOP (1) wecma.Datum AS WEDatum, r.Meldung AS WEMeldung              FROM dbo.abaWareneinsatzSeriennummernDetailsMA AS wecma              LEFT JOIN dbo.ELBELORPpsRueckmeldungen AS r ON r.Mandant = wecma.Mandant AND r.RueckmeldungID = wecma.RueckmeldungID              WHERE wecma.Mandant = w.Mandant AND wecma.BelID = w.BelID AND wecma.KeyValue = w.WEKeyValue              ORDER BY wecma.RueckmeldungID DESC) AS weInfo ORDER BY w.LevelIndex";
        // Columns map by name onto WareneinsatzSeriennummernHierarchieItem; the anonymous object
        // supplies @Mandant, @keyValue and @ebene.
        return conn.Query<WareneinsatzSeriennummernHierarchieItem>(sql, new { Mandant = manId, keyValue, ebene }, trans);
    }

    public static IEnumerable<WareneinsatzSeriennummernHierarchieItem> GetHierarchieOut(IDbConnection conn, IDbTransaction trans, short manId, string weKeyValue, short ebene)
    {
        // Same SELECT as GetHierarchieIn, except that it starts from a material key through
        // abaRvbWareneinsatzSeriennummernOut. A change to columns or joins has to be made in both
        // strings to keep the mapped items alike.
        var sql = $@"SELECT ROW_NUMBER() OVER(ORDER BY w.KeyValue ASC) AS ID, w.*, x.Ebene, ELBELORArtikel.Matchcode, ELBELORArtikel.Basismengeneinheit, ELBELORArtikel.DezimalstellenBasis, ELBELORArtikel.Warennummer, vat.AuspraegungText, FmSeriennummern.Verfallsdatum, FmSeriennummern.abaFreigabeStatus as FreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, FmSeriennummern.abaFreigabeStatus, 1) as FreigabeStatusShow, ELBELORArtikelWE.Matchcode AS WEMatchcode, ELBELORArtikelWE.Basismengeneinheit AS WEBasismengeneinheit, ELBELORArtikelWE.DezimalstellenBasis AS WEDezimalstellenBasis, ELBELORArtikelWE.Warennummer AS WEWarennummer, vatWE.AuspraegungText AS WEAuspraegungText, WeSeriennummern.Verfallsdatum AS WEVerfallsdatum, WeSeriennummern.abaFreigabeStatus AS WEFreigabeStatus, dbo.abaGetFreigabeStatusBezeichnung(w.Mandant, WeSeriennummern.abaFreigabeStatus, 1) AS WEFreigabeStatusShow, weInfo.WEMeldung AS Bemerkungen, weInfo.WEDatum AS Datum FROM abaRvbWareneinsatzSeriennummernOut(@Mandant, @weKeyValue, @ebene) w CROSS APPLY(SELECT LevelIndexClean = STUFF((SELECT '.' + CONVERT(varchar(20), TRY_CONVERT(int, T.N.value('.', 'varchar(20)'))) FROM(SELECT CAST('<x><i>' +                            REPLACE(w.LevelIndex, '.', '</i><i>') + '</i></x>' AS xml) AS X) AS A CROSS APPLY A.X.nodes('/x/i') AS T(N) FOR XML PATH(''), TYPE).value('.', 'varchar(max)'), 1, 1, '')) s CROSS APPLY(SELECT Ebene = CASE WHEN s.LevelIndexClean LIKE '0.%' THEN STUFF(s.LevelIndexClean, 1, 2, '') ELSE s.LevelIndexClean END) x INNER JOIN abaSeriennummern as FmSeriennummern with(readuncommitted)  on FmSeriennummern.Mandant = w.Mandant and FmSeriennummern.Artikelnummer = w.Artikelnummer and FmSeriennummern.AuspraegungID = w.AuspraegungID and FmSeriennummern.Seriennummer = w.Seriennummer INNER JOIN abaSeriennummern as WeSeriennummern with(readuncommitted)  on WeSeriennummern.Mandant = w.Mandant and WeSeriennummern.Artikelnummer = w.WEArtikelnummer and WeSeriennummern.AuspraegungID = w.WEAuspraegungID and WeSeriennummern.Seriennummer = w.WESeriennummer INNER JOIN ELBELORArtikel ON ELBELORArtikel.Mandant = w.Mandant AND ELBELORArtikel.Artikelnummer = w.Artikelnummer INNER JOIN ELBELORArtikel AS ELBELORArtikelWE ON ELBELORArtikelWE.Mandant = w.Mandant AND ELBELORArtikelWE.Artikelnummer = w.WEArtikelnummer LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vat ON vat.Mandant = w.Mandant AND vat.AuspraegungID = w.AuspraegungID LEFT JOIN dbo.ELBELORVariantenAnzeigeTexte AS vatWE ON vatWE.Mandant = w.Mandant AND vatWE.AuspraegungID = w.WEAuspraegungID OUTER APPLY(SELECT TOP (1) wecma.Datum AS WEDatum, r.Meldung AS WEMeldung              FROM dbo.abaWareneinsatzSeriennummernDetailsMA AS wecma              LEFT JOIN dbo.ELBELORPpsRueckmeldungen AS r ON r.Mandant = wecma.Mandant AND r.RueckmeldungID = wecma.RueckmeldungID              WHERE wecma.Mandant = w.Mandant AND wecma.BelID = w.BelID AND wecma.KeyValue = w.WEKeyValue              ORDER BY wecma.RueckmeldungID DESC) AS weInfo ORDER BY w.LevelIndex";
        return conn.Query<WareneinsatzSeriennummernHierarchieItem>(sql, new { Mandant = manId, weKeyValue, ebene }, trans);
    }

    /// <summary>
    /// Only Mandant, BelID, KeyValue and WEKeyValue are selected, so the returned items carry no
    /// quantities, IDs or detail lists.
    /// </summary>
    public static IEnumerable<WareneinsatzSeriennummernItem> GetSeriennummernWareneinsatzByRueckmeldung(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, int rueckmeldungId, WareneinsatzSeriennummerPpsRueckmeldungTyp wareneinsatzSeriennummerPpsRueckmeldungTyp)
    {
        // The cross join links every FM key with every material key that has booked quantity in
        // the same BelID. The rueckmeldungId filter applies only to the side chosen by the type, and
        // only when it is greater than 0.
        var sql = $@"with KeyValues(Mandant, BelID, KeyValue, WEKeyValue) as 
 (
 select wFM.Mandant, wFM.BelID, wFM.KeyValue, wMA.KeyValue as WEKeyValue 
  from abaWareneinsatzSeriennummernDetailsFM wFM with (readuncommitted) 
 cross join 
 (
     select wMA.BelID, wMA.KeyValue, SUM(wMA.Menge) as MengeMA from abaWareneinsatzSeriennummernDetailsMA wMA with (readuncommitted) ";
        sql += " where wMA.Mandant = @Mandant and wMA.BelID in @BelIds";
        // The material filter sits inside the grouped subquery, so only material keys booked under
        // that feedback take part in the cross join.
        if (wareneinsatzSeriennummerPpsRueckmeldungTyp == WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial && rueckmeldungId > 0)
        {
            sql += " and wMA.RueckmeldungID = @rueckmeldungId";
        }
        sql += $" group by wMA.BelID, wMA.KeyValue ) wMA where wFM.Mandant = @Mandant and wFM.BelId in @BelIds and wMA.BelID = wFM.BelID";
        // The finished-good filter sits on the outer wFM side, so the chosen FM keys still pair
        // with every material key of their BelID.
        if (wareneinsatzSeriennummerPpsRueckmeldungTyp == WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung && rueckmeldungId > 0)
        {
            sql += " and wFM.RueckmeldungID = @rueckmeldungId";
        }
        // Grouping on the four output columns collapses the duplicates produced when several FM or
        // MA detail rows share a key.
        sql += $" group by wFM.Mandant, wFM.BelID, wFM.KeyValue, wMA.KeyValue)select * from KeyValues";
        return conn.Query<WareneinsatzSeriennummernItem>(sql, new { Mandant = manId, BelIds = belIds, rueckmeldungId }, trans);
    }

    public static void Save(IDbConnection conn, IDbTransaction trans, WareneinsatzSeriennummernItem item, string userName, bool deepSave)
    {
        // Runs before the zero check, which reads MengeFM and MengeMA as this call leaves them.
        item.RefreshMengen();
        // A row with neither FM nor MA quantity is removed with its PPS details instead of being
        // stored, whatever deepSave says.
        if (item.MengeFM == 0 && item.MengeMA == 0)
        {
            Delete(conn, trans, item);
        }
        else
        {
            // SqlBuilder builds the statement from the item type, the table and Clause; Dapper
            // binds the item's properties to its parameters by name.
            var sql = SqlBuilder.GetSqlUpsertString<WareneinsatzSeriennummernItem>(conn, trans, Table, Clause);
            // A positive ID takes the update path; 0 or less inserts and reads back the new
            // identity.
            if (item.WareneinsatzID > 0)
            {
                conn.Execute(sql, item, trans);
            }
            else
            {
                // SCOPE_IDENTITY returns the identity created in this batch, and storing it on the
                // item lets later Save or Delete calls find the row by WareneinsatzID.
                sql += $"; select SCOPE_IDENTITY();";
                item.WareneinsatzID = conn.ExecuteScalar<int>(sql, item, trans);
            }

            // Without deepSave only the row itself is written and its stored details stay as they
            // are.
            if (!deepSave)
                return;

            // Each list is saved with its own feedback type, the same split LoadDetails uses when
            // filling these lists.
            foreach (var pp in item.PpsDetailsFertigmeldungen)
            {
                WareneinsatzSeriennummernDetailsPpsData.Save(conn, trans, pp, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung);
            }

            foreach (var pp in item.PpsDetailsMaterial)
            {
                WareneinsatzSeriennummernDetailsPpsData.Save(conn, trans, pp, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial);
            }
        }
    }

    /// <summary>
    /// Details of both types are cleared before the rows, with 0 passed as RueckmeldungID. For the
    /// row delete, an empty belIds set drops the BelID filter, so every row of the Mandant is
    /// removed.
    /// </summary>
    public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds)
    {
        WareneinsatzSeriennummernDetailsPpsData.Delete(conn, trans, manId, belIds, 0, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung);
        WareneinsatzSeriennummernDetailsPpsData.Delete(conn, trans, manId, belIds, 0, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial);

        var sql = $"delete {Table} where Mandant = @Mandant " + (belIds.Count > 0 ? " and BelID in @BelIds" : "");
        conn.Execute(sql, new { Mandant = manId, BelIds = belIds }, trans);
    }

    /// <summary>
    /// Removes the item's details one feedback at a time, keyed by the detail's Mandant and
    /// RueckmeldungID and the item's BelID. It then deletes the row by the Mandant and
    /// WareneinsatzID bound from the item.
    /// </summary>
    public static void Delete(IDbConnection conn, IDbTransaction trans, WareneinsatzSeriennummernItem item)
    {
        foreach (var pp in item.PpsDetailsFertigmeldungen)
        {
            WareneinsatzSeriennummernDetailsPpsData.Delete(conn, trans, pp.Mandant, new HashSet<int>() { item.BelID }, pp.RueckmeldungID, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung);
        }

        foreach (var pp in item.PpsDetailsMaterial)
        {
            WareneinsatzSeriennummernDetailsPpsData.Delete(conn, trans, pp.Mandant, new HashSet<int>() { item.BelID }, pp.RueckmeldungID, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial);
        }

        var sql = $"delete {Table} where Mandant = @Mandant and WareneinsatzID = @WareneinsatzID";
        conn.Execute(sql, item, trans);
    }

    /// <summary>
    /// Removes rows only and leaves their PPS details. Unlike the first Delete, the BelID filter is
    /// always applied, so Dapper's expansion of an empty set matches no rows.
    /// </summary>
    public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string weKeyValue)
    {
        var sql = $"delete {Table} where Mandant = @Mandant and BelID in @BelIds";
        // A null, empty or blank weKeyValue removes every row of the given BelIDs instead of
        // matching an empty key.
        if (!string.IsNullOrWhiteSpace(weKeyValue))
        {
            sql += " and WEKeyValue = @weKeyValue";
        }

        conn.Execute(sql, new { Mandant = manId, BelIds = belIds, weKeyValue }, trans);
    }

    public static void Rebuild(IDbConnection conn, IDbTransaction trans, short manId, string benutzer, bool rebuildComplete)
    {
        // An empty set has Count 0, so the statements below drop "BelID in @BelIds" and cover
        // every BelID of the Mandant.
        Rebuild(conn, trans, manId, new HashSet<int>(), true, benutzer, rebuildComplete);
    }

    /// <summary>
    /// Steps run in a fixed order: optional delete, optional PPS detail rebuild, row inserts, then
    /// the quantity, share and factor updates, each reading values the earlier step wrote.
    /// </summary>
    public static void Rebuild(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, bool rebuildPpsEntries, string benutzer, bool rebuildComplete)
    {
        // A complete rebuild deletes first so the inserts recreate every pair; otherwise existing
        // rows and their stored values stay and only missing pairs are added.
        if (rebuildComplete)
        {
            Delete(conn, trans, manId, belIds);
        }

        // The quantity updates below sum the FM and MA detail tables, so they have to follow any
        // detail rebuild.
        if (rebuildPpsEntries)
        {
            WareneinsatzSeriennummernDetailsPpsData.Rebuild(conn, trans, manId, belIds);
        }

        // Fertigmeldung pairs are inserted first; the Verschnitt pass then skips pairs already
        // present through its not-exists check.
        RebuildWareneinsatzIntern(conn, trans, manId, belIds, benutzer, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung);
        RebuildWareneinsatzIntern(conn, trans, manId, belIds, benutzer, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypVerschnitt);

        // MengeFM sums the FM details of the row's KeyValue in its BelID, and MengeFMGesamt sums
        // all FM details of the BelID. The share follows, e.g. MengeFM 3 of MengeFMGesamt 12 gives
        // 100 / 12 * 3 = 25. It is 0 when the total is 0 or null.
        var rebuild = $@"update w set MengeFM = isnull((select SUM(wFM.Menge) from abaWareneinsatzSeriennummernDetailsFM wFM with (readuncommitted) where wFM.Mandant = w.Mandant and wFM.KeyValue = w.KeyValue and wFM.BelID = w.BelID), 0), MengeFMGesamt = isnull((select SUM(wFM.Menge) from abaWareneinsatzSeriennummernDetailsFM wFM with (readuncommitted) where wFM.Mandant = w.Mandant and wFM.BelID = w.BelID), 0) from abaWareneinsatzSeriennummern w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "") +
"; " +
$@"update w set ProzAnteilMengeFM = case isnull(MengeFMGesamt, 0) when 0 then 0 else CAST(100 AS DECIMAL(10,2)) / MengeFMGesamt * MengeFM end from abaWareneinsatzSeriennummern w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "") + ";";
        // Both statements go in one batch and run in order, so the share reads the totals written
        // just before it.
        conn.Execute(rebuild, new { Mandant = manId, BelIds = belIds }, trans);

        // MengeMAGesamt is the full material sum for the row's WEKeyValue in its BelID. MengeMA is
        // that sum scaled by the FM share, e.g. 8 / 100 * 25 = 2, so this statement must follow
        // the share update.
        var rebuildMA = $@"update w set MengeMAGesamt = isnull((select SUM(wMA.Menge) from abaWareneinsatzSeriennummernDetailsMA wMA with (readuncommitted) where wMA.Mandant = w.Mandant and wMA.KeyValue = w.WEKeyValue and wMA.BelID = w.BelID), 0) , MengeMA = isnull((select SUM(wMA.Menge) from abaWareneinsatzSeriennummernDetailsMA wMA with (readuncommitted)  where wMA.Mandant = w.Mandant and wMA.KeyValue = w.WEKeyValue and wMA.BelID = w.BelID), 0) / CAST(100 AS DECIMAL(10,2)) * ProzAnteilMengeFM from abaWareneinsatzSeriennummern w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "");
        conn.Execute(rebuildMA, new { Mandant = manId, BelIds = belIds }, trans);

        // Faktor is material per finished-good unit, e.g. MengeMA 2 / MengeFM 3 ≈ 0.667; a null or
        // 0 MengeFM gives 0 instead of a division by zero.
        var rebuildFac = $@"update w set Faktor = case when isnull(MengeFM, 0) = 0 then 0 else isnull(MengeMA, 0) / MengeFM end from abaWareneinsatzSeriennummern w with (readuncommitted) where w.Mandant = @Mandant " + (belIds.Count > 0 ? " and w.BelID in @BelIds" : "");
        conn.Execute(rebuildFac, new { Mandant = manId, BelIds = belIds }, trans);
    }

    /// <summary>
    /// Inserts one row for each serial booked under rueckmeldungTyp, paired with each material
    /// serial booked as PpsRmTypMaterial in the same BelID of the Mandant.
    /// </summary>
    private static void RebuildWareneinsatzIntern(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, string benutzer, WareneinsatzSeriennummerPpsRueckmeldungTyp rueckmeldungTyp)
    {
        // Keys are built as Artikelnummer::AuspraegungID::Seriennummer, e.g. "A100::5::SN1".
        // MitAufloesenWareneinsatz is 0 when both sides are the same serial or a summed quantity
        // is negative, and -1 otherwise. Datum takes the earliest start time of the material
        // serial. The rMA subquery gives each material serial once per BelID with Menge 1.
        var rebuild = $@"insert into abaWareneinsatzSeriennummern (Mandant, BelID, Artikelnummer, AuspraegungID, Seriennummer, KeyValue, WEArtikelnummer, WEAuspraegungID, WESeriennummer, WEKeyValue, MitAufloesenWareneinsatz, StatusDatum, StatusBearbeiter, Datum, StatusWareneinsatzIn, StatusWareneinsatzOut) select distinct r.Mandant, r.BelID, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, CONVERT(varchar(max), r.Artikelnummer + '::' + convert(varchar(10), r.AuspraegungID) + '::' + rs.Seriennummer) as KeyValue, rMA.Artikelnummer AS WEArtikelnummer, rMA.AuspraegungID AS WEAuspraegungID, rMA.Seriennummer AS WESeriennummer, CONVERT(varchar(max), rMA.Artikelnummer + '::' + convert(varchar(10), rMA.AuspraegungID) + '::' + rMA.Seriennummer) as WEKeyValue, case
        when r.Artikelnummer = rMA.Artikelnummer and r.AuspraegungID = rMA.AuspraegungID and rs.Seriennummer = rMA.Seriennummer then 0
        when SUM(r.Menge) < 0 or SUM(rMA.Menge) < 0 then 0
        else -1
   end as MitAufloesenWareneinsatz, GetDate(), @benutzer, MIN(rMA.DAtum) AS Datum, 0 AS StatusWareneinsatzIn, 0 AS StatusWareneinsatzOut from ELBELORPpsRueckmeldungen r with (readuncommitted) inner join ELBELORPpsRueckmeldungenSerienNr rs with (readuncommitted) on rs.Mandant = r.Mandant and rs.RueckmeldungID = r.RueckmeldungID inner join 
 (select distinct r.Mandant, r.BelId, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, MIN(r.DatumZeitStart) AS Datum, 1 AS Menge 
  from ELBELORPpsRueckmeldungen r with (readuncommitted) inner join ELBELORPpsRueckmeldungenSerienNr rs with (readuncommitted) on rs.Mandant = r.Mandant and rs.RueckmeldungID = r.RueckmeldungID" +
@$" where r.typ = {(short)WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial} and r.Mandant = @Mandant {(belIds.Count > 0 ? " and r.BelID in @BelIds" : "")}" +
@" group by r.Mandant, r.BelId, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer
 ) 
 rMA on r.Mandant = rMA.Mandant and r.BelID = rMA.BelID where r.typ = @rueckmeldungTyp and r.Mandant = @Mandant " + (belIds.Count > 0 ? " and r.BelID in @BelIds" : "");
        // For Verschnitt, serials that were also booked as material for the same BelID, article
        // and variant are left out.
        if (rueckmeldungTyp == WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypVerschnitt)
        {
            rebuild += $@" and not exists (select 1 from ELBELORPpsRueckmeldungen rSub
                    inner join ELBELORPpsRueckmeldungenSerienNr rsSub on rsSub.Mandant = rSub.Mandant and rsSub.RueckmeldungID = rSub.RueckmeldungID
                    where rSub.Mandant = r.Mandant AND rSub.BelID = r.BelID AND rSub.Artikelnummer = r.Artikelnummer AND rSub.AuspraegungID = r.AuspraegungID" +
                     $" and rsSub.Seriennummer = rs.Seriennummer AND rSub.Typ = {(short)WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial}) ";
        }

        // The not-exists check skips pairs already in the table, which keeps repeated or partial
        // rebuilds from duplicating rows. The grouping makes the SUM and MIN aggregates above
        // apply per pair.
        rebuild += $@"  and not exists (select 1 from abaWareneinsatzSeriennummern w with (readuncommitted) where w.Mandant = r.Mandant and w.BelID = r.BelID  and w.Artikelnummer = r.Artikelnummer and w.AuspraegungID = r.AuspraegungID and w.Seriennummer = rs.Seriennummer
                  and w.WEArtikelnummer = rMA.Artikelnummer and w.WEAuspraegungID = rMa.AuspraegungID and w.WESeriennummer = rMa.Seriennummer) group by r.Mandant, r.BelID, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, rMA.Artikelnummer, rMA.AuspraegungID, rMA.Seriennummer order by r.Artikelnummer";
        // The enum is passed as @rueckmeldungTyp, while the material type is written into the SQL
        // as its short value.
        conn.Execute(rebuild, new { Mandant = manId, BelIds = belIds, benutzer, rueckmeldungTyp }, trans);
    }

    /// <summary>
    /// Each item triggers its own two detail queries.
    /// </summary>
    private static void LoadDetails(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<WareneinsatzSeriennummernItem> items)
    {
        foreach (var item in items)
        {
            LoadDetails(conn, trans, manId, item);
        }
    }

    /// <summary>
    /// Finished-good details are restricted to the item's KeyValue, material details to its
    /// WEKeyValue.
    /// </summary>
    private static void LoadDetails(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzSeriennummernItem item)
    {
        // AddRange appends, so loading the same item twice leaves its details in the lists twice.
        item.PpsDetailsFertigmeldungen.AddRange(WareneinsatzSeriennummernDetailsPpsData.Get(conn, trans, manId, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung, new HashSet<int>() { item.BelID }, item.KeyValue));
        item.PpsDetailsMaterial.AddRange(WareneinsatzSeriennummernDetailsPpsData.Get(conn, trans, manId, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial, new HashSet<int>() { item.BelID }, item.WEKeyValue));
    }
}
