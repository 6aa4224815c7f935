/*
 * Reads, saves and deletes rows of abaArtikelAnalysenMerkmaleWdh, identified by Mandant, article
 * number, AuspraegungID, MerkmalID and WiederholungsTyp rather than by a numeric ID. Rows are
 * returned as queried, with nothing further loaded onto them. SaveList brings the stored types for
 * one article, variant and MerkmalID in line with a given list: it deletes stored types the list
 * lacks, then saves each item with a non-blank type. Save rejects a blank WiederholungsTyp, and
 * SaveList filters such items out before calling it.
 */
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
public static class ArtikelAnalysenMerkmaleWiederholungenData
{
    /// <summary>
    /// Table name for SqlBuilder in Save; the SQL strings below repeat it literally.
    /// </summary>
    private const string Table = "abaArtikelAnalysenMerkmaleWdh";

    private static readonly string ReadOnlyProperties =
        "Timestamp";

    public static IList<ArtikelAnalysenMerkmaleWiederholungItem> Get(
        Mandant man,
        string artikelnummer, int auspraegungId, int merkmalId)
    {
        // Returns every WiederholungsTyp row of one MerkmalID; SaveList uses it to find the stored
        // types.
        var sqlQuery =
            "SELECT * FROM abaArtikelAnalysenMerkmaleWdh with (readuncommitted) WHERE Mandant = @Mandant " +
            "AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID";

        var sqlParams = new
        {
            Mandant = man.Id,
            Artikelnummer = artikelnummer,
            AuspraegungID = auspraegungId,
            MerkmalID = merkmalId
        };

        return man.MainDevice.Query<ArtikelAnalysenMerkmaleWiederholungItem>(sqlQuery, sqlParams).ToList();
    }
    public static IList<ArtikelAnalysenMerkmaleWiederholungItem> Get(
        Mandant man,
        string artikelnummer, int auspraegungId)
    {
        // Same read without the MerkmalID filter, covering all Merkmale of the article and
        // variant.
        var sqlQuery =
            "SELECT * FROM abaArtikelAnalysenMerkmaleWdh with (readuncommitted) WHERE Mandant = @Mandant " +
            "AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

        var sqlParams = new
        {
            Mandant = man.Id,
            Artikelnummer = artikelnummer,
            AuspraegungID = auspraegungId
        };

        return man.MainDevice.Query<ArtikelAnalysenMerkmaleWiederholungItem>(sqlQuery, sqlParams).ToList();
    }
    public static ArtikelAnalysenMerkmaleWiederholungItem Get(
        Mandant man,
        string artikelnummer, int auspraegungId, int merkmalId, string wiederholungsTyp)
    {
        var sqlQuery =
            "SELECT * FROM abaArtikelAnalysenMerkmaleWdh with (readuncommitted) WHERE Mandant = @Mandant " +
            "AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID " +
            "AND WiederholungsTyp = @WiederholungsTyp";

        var sqlParams = new
        {
            Mandant = man.Id,
            Artikelnummer = artikelnummer,
            AuspraegungID = auspraegungId,
            MerkmalID = merkmalId,
            WiederholungsTyp = wiederholungsTyp
        };

        // No row with this type gives null; if several match, only the first is returned.
        return man.MainDevice.QueryFirstOrDefault<ArtikelAnalysenMerkmaleWiederholungItem>(sqlQuery, sqlParams);
    }

    public static void Save(
        Mandant man,
        ArtikelAnalysenMerkmaleWiederholungItem item)
    {
        // Blank or whitespace types are rejected with an ApplicationException before any SQL is
        // built.
        if (string.IsNullOrWhiteSpace(item.WiederholungsTyp))
        {
            throw new ApplicationException("WiederholungsTyp ist leer.");
        }

        // The row is matched on all five key columns rather than an ID, so an item with a changed
        // WiederholungsTyp matches a different row.
        var where = "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID AND WiederholungsTyp = @WiederholungsTyp";

        var sql = SqlBuilder.GetSqlSaveString<ArtikelAnalysenMerkmaleWiederholungItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, where, null, ReadOnlyProperties);

        man.MainDevice.Execute(sql, item);
    }

    public static void SaveList(
        Mandant man, ArtikelAnalysenMerkmaleItem merkmaleItem,
        IList<ArtikelAnalysenMerkmaleWiederholungItem> items)
    {
        // Blank types are ignored here and are not passed to Save below.
        var itemList = items.Where(p => !string.IsNullOrWhiteSpace(p.WiederholungsTyp)).Select(p => p.WiederholungsTyp).Distinct().ToList();

        // Types currently stored for merkmaleItem's article, variant and MerkmalID.
        var wdhListDb = Get(
            man, merkmaleItem.Artikelnummer, merkmaleItem.AuspraegungID, merkmaleItem.MerkmalID)
            .Select(p => p.WiederholungsTyp).ToList();

        // Leaves only stored types absent from items. Example: stored A, B, C and items A, C, D
        // leave B, which is deleted; A, C and D are then saved.
        itemList.ForEach(wdh =>
        {
            if (wdhListDb.Contains(wdh)) wdhListDb.Remove(wdh);
        });

        // Deletes use merkmaleItem's key fields while Save uses each item's own fields, so the two
        // line up only when items carry the same article, variant and MerkmalID.
        wdhListDb.ForEach(wdh => Delete(man, merkmaleItem.Artikelnummer, merkmaleItem.AuspraegungID, merkmaleItem.MerkmalID, wdh));

        items.Where(p => !string.IsNullOrWhiteSpace(p.WiederholungsTyp)).ToList().ForEach(item => Save(man, item));

    }

    public static void Delete(Mandant man, ArtikelAnalysenMerkmaleWiederholungItem item)
    {
        // Removes one row, matched on all five key fields taken from the item.
        Delete(man, item.Artikelnummer, item.AuspraegungID, item.MerkmalID, item.WiederholungsTyp);
    }

    public static void Delete(Mandant man,
        string artikelnummer, int auspraegungId, int? merkmalId)
    {
        var sqlQuery =
            "DELETE FROM abaArtikelAnalysenMerkmaleWdh WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

        // Without a merkmalId every type of every Merkmal for the article and variant is deleted.
        if (merkmalId.HasValue)
            sqlQuery += " AND MerkmalID = @MerkmalID";

        var sqlParams = new
        {
            Mandant = man.Id,
            Artikelnummer = artikelnummer,
            AuspraegungID = auspraegungId,
            MerkmalID = merkmalId
        };

        man.MainDevice.Execute(sqlQuery, sqlParams);
    }

    public static void Delete(Mandant man,
        string artikelnummer, int auspraegungId, int merkmalId, string wiederholungsTyp)
    {
        var sqlQuery =
            "DELETE FROM abaArtikelAnalysenMerkmaleWdh WHERE Mandant = @Mandant " +
            "AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID " +
            "AND WiederholungsTyp = @WiederholungsTyp";

        var sqlParams = new
        {
            Mandant = man.Id,
            Artikelnummer = artikelnummer,
            AuspraegungID = auspraegungId,
            MerkmalID = merkmalId,
            WiederholungsTyp = wiederholungsTyp
        };

        man.MainDevice.Execute(sqlQuery, sqlParams);
    }
}
}
