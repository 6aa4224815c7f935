/*
 * Builds and runs the SQL that finds, for an article variant or for one charge of it, which
 * resources with Inhaltsstoff assignments go into it and in what amount. It also finds the
 * production orders involved and the EK or VK document rows to recalculate. Each method sends one
 * statement through mandant.MainDevice.Query with an anonymous parameter object and returns the
 * mapped rows. The charge-based queries match Wareneinsatz rows by the key
 * 'article::variant::charge'. The two Wareneinsatz methods return an empty sequence when
 * abaWareneinsatzChargen does not exist.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Helper;

public static class RessourcenHelper
{
    /// <summary>
    /// Sums EinsatzMenge per resource and variant from the recursive resource view for the given
    /// article variant. It keeps only resources with a direct Inhaltsstoff row or membership in a
    /// group with Aktiv = -1; the inner join to the group's Inhaltsstoff rows drops groups that
    /// have none.
    /// </summary>
    public static IEnumerable<RohstoffItem> GetRessourcenItems(Mandant mandant, string artikelnummer, int auspraegungId)
    {
        const string sql = @"select r.Ressourcenummer, r.AuspraegungID, SUM(r.EinsatzMenge) AS EinsatzMenge from abaVwVerpackungsverordnungRessourcenRekursiv r "
                           + @" where r.Mandant = @Mandant and r.KeyValueArtikelnummer = @artikelnummer and r.KeyValueAuspraegungID = @auspraegungId "
                           + @" and (exists (select top 1 -1 from abaVerpackVerordnungInhaltsstoffeArtikel ia with (readuncommitted)"
                           + @" where ia.Mandant = r.Mandant and ia.Artikelnummer = r.Ressourcenummer and ia.AuspraegungID = r.AuspraegungID) "
                           + @" or exists (select 1 from abaVerpackVerordnungGruppen g with (readuncommitted)"
                           + @"                        inner join abaVerpackVerordnungGruppenInhaltsstoffe gi with (readuncommitted) on gi.Mandant = g.Mandant and gi.Gruppe = g.Gruppe"
                           + @"                        inner join abaVerpackVerordnungGruppenArtikel ga with (readuncommitted)  on ga.Mandant = g.Mandant and ga.Gruppe = g.Gruppe"
                           + @"                where g.Aktiv = -1 and ga.Mandant = r.Mandant and ga.Artikelnummer = r.Ressourcenummer and ga.AuspraegungID = r.AuspraegungID)) "
                           + @" group by r.Ressourcenummer, r.AuspraegungID";

        return mandant.MainDevice.Query<RohstoffItem>(sql, new { Mandant = mandant.Id, artikelnummer, auspraegungId });
    }

    /// <summary>
    /// Computes per-resource usage for one charge from the Wareneinsatz level tree joined to
    /// production order positions. Factors are multiplied down from the top level. A row that
    /// repeats an earlier sibling (same BelID, resource, variant and parent, later LevelIndex) gets
    /// factor 0, and every row below it inherits that 0. The adjusted factors are then summed per
    /// resource and variant, limited to resources with Inhaltsstoffe as in GetRessourcenItems.
    /// </summary>
    public static IEnumerable<RohstoffItem> GetPpsFaBelegeRessourcenItems(Mandant mandant, string artikelnummer, int auspraegungId, string charge)
    {
        // For example, article 4711, variant 0 and charge C1 give '4711::0::C1', which is compared
        // with KeyValueFirstLevel.
        string keyValue = $"{artikelnummer}::{auspraegungId}::{charge}";

        // The leading semicolon ends any prior statement before WITH. ParentLevelIndex drops the
        // last dot segment: '000.001.002' has length 11 and its reverse has the first dot at 4, so
        // LEFT keeps 7 characters, '000.001'. A LevelIndex without a dot gets NULL and joins
        // nowhere. Rows whose parent is '000' seed the recursion. Faktor is position
        // Fertigungmenge over order Fertigungmenge, e.g. 5 / 10 = 0.5, and a zero order quantity
        // gives NULL via NULLIF. A child at 0.4 under that row gets 0.5 × 0.4 = 0.2. MAXRECURSION
        // 32767 lifts SQL Server's default limit of 100.
        string sql = ";WITH Base AS ( "
                     + "SELECT DISTINCT  "
                     + "    wein.Mandant, "
                     + "    wein.BelID, "
                     + "    wein.WEArtikelnummer, "
                     + "    wein.WEAuspraegungID, "
                     + "    wein.LevelIndex , "
                     + "    CASE  "
                     + "    WHEN CHARINDEX('.', wein.LevelIndex) = 0 THEN NULL "
                     + "    ELSE LEFT(wein.LevelIndex, LEN(wein.LevelIndex) - CHARINDEX('.', REVERSE(wein.LevelIndex))) "
                     + "    END AS ParentLevelIndex , "
                     + "    CAST(bp.Fertigungmenge / NULLIF(b.Fertigungmenge, 0) AS DECIMAL(38, 12)) AS Faktor "
                     + "FROM abaRvbWareneinsatzChargenIn wein " 
                     + "INNER JOIN ELBELORPpsFaBelegePositionen bp ON bp.Mandant = wein.Mandant AND bp.BelID = wein.BelID AND bp.Ressourcenummer = wein.WEArtikelnummer AND bp.AuspraegungID = wein.WEAuspraegungID " 
                     + "INNER JOIN ELBELORPpsFaBelege b ON b.Mandant = bp.Mandant AND b.BelID = bp.BelID "
                     + "WHERE wein.KeyValueFirstLevel = @keyValue AND wein.Mandant = @Mandant), "
                     + "Rec0 AS " 
                     + " ( " 
                     + " SELECT b.*, CAST(b.Faktor AS DECIMAL(38,12)) AS FaktorZuTop " 
                     + " FROM Base b WHERE b.ParentLevelIndex = '000' " 
                     + " UNION ALL " 
                     + " SELECT c.*, CAST(p.FaktorZuTop * c.Faktor AS DECIMAL(38,12)) AS FaktorZuTop " 
                     + " FROM Base c INNER JOIN Rec0 p ON p.LevelIndex = c.ParentLevelIndex "
                     + " ), "
                     + " Dedup AS "
                     + " ( "
                     + " SELECT r.*, ROW_NUMBER() OVER (PARTITION BY r.Mandant, r.WEArtikelnummer, r.WEAuspraegungID, r.ParentLevelIndex, r.BelID ORDER BY r.LevelIndex) AS rn "
                     + " FROM Rec0 r "
                     + " ), "
                     + " KillSeeds AS "
                     + " ("
                     + " SELECT d.Mandant, d.BelID, d.WEArtikelnummer, d.WEAuspraegungID, d.LevelIndex FROM Dedup d WHERE d.rn > 1 "
                     + " ), "
                     + " KillTree AS "
                     + " ( " 
                     + " SELECT s.Mandant, s.BelID, s.WEArtikelnummer, s.WEAuspraegungID, s.LevelIndex FROM KillSeeds s "
                     + " UNION ALL "
                     + " SELECT d.Mandant, d.BelID, d.WEArtikelnummer, d.WEAuspraegungID, d.LevelIndex " 
                     + " FROM Dedup d  "
                     + " INNER JOIN KillTree k ON k.Mandant = d.Mandant AND k.BelID = d.BelID AND k.WEArtikelnummer = d.WEArtikelnummer AND k.WEAuspraegungID = d.WEAuspraegungID "
                     + " AND d.ParentLevelIndex = k.LevelIndex "
                     + " ), "
                     + " RecAdj AS ( "
                     + " SELECT b.*, CAST( "
                     + "       CASE  "
                     + "       WHEN EXISTS (SELECT 1 FROM KillTree k WHERE k.Mandant = b.Mandant AND k.BelID = b.BelID AND k.WEArtikelnummer = b.WEArtikelnummer AND k.WEAuspraegungID = b.WEAuspraegungID "
                     + "                    AND k.LevelIndex = b.LevelIndex) "
                     + "       THEN 0 "
                     + "       ELSE b.Faktor  "
                     + "        END AS DECIMAL(38,12))  AS FaktorZuTopAdj "
                     + " FROM Base b   "
                     + " WHERE b.ParentLevelIndex = '000' "
                     + " UNION ALL "
                     + " SELECT c.*, CAST( "
                     + "       CASE  "
                     + "       WHEN p.FaktorZuTopAdj = 0  "
                     + "       THEN 0  "
                     + "       WHEN EXISTS (SELECT 1 FROM KillTree k WHERE k.Mandant = c.Mandant AND k.BelID = c.BelID AND k.WEArtikelnummer = c.WEArtikelnummer AND k.WEAuspraegungID = c.WEAuspraegungID "
                     + "                    AND k.LevelIndex = c.LevelIndex) "
                     + "       THEN 0 "
                     + "       ELSE p.FaktorZuTopAdj * c.Faktor END AS DECIMAL(38,12))   AS FaktorZuTopAdj "
                     + " FROM Base c INNER JOIN RecAdj p ON p.LevelIndex = c.ParentLevelIndex " 
                     + " ) "
                     + " SELECT d.WEArtikelnummer as Ressourcenummer, d.WEAuspraegungID as AuspraegungID, sum(a.FaktorZuTopAdj) as EinsatzMenge FROM Dedup d "
                     + " INNER JOIN RecAdj a ON a.Mandant = d.Mandant AND a.BelID = d.BelID AND a.WEArtikelnummer = d.WEArtikelnummer AND a.WEAuspraegungID = d.WEAuspraegungID AND a.LevelIndex = d.LevelIndex"
                     + " where (exists (select top 1 -1 from abaVerpackVerordnungInhaltsstoffeArtikel ia with (readuncommitted)"
                     + " where ia.Mandant = d.Mandant and ia.Artikelnummer = d.WEArtikelnummer and ia.AuspraegungID = d.WEAuspraegungID) "
                     + " or exists (select 1 from abaVerpackVerordnungGruppen g with (readuncommitted)"
                     + "                        inner join abaVerpackVerordnungGruppenInhaltsstoffe gi with (readuncommitted) on gi.Mandant = g.Mandant and gi.Gruppe = g.Gruppe"
                     + "                        inner join abaVerpackVerordnungGruppenArtikel ga with (readuncommitted)  on ga.Mandant = g.Mandant and ga.Gruppe = g.Gruppe"
                     + "                where g.Aktiv = -1 and ga.Mandant = d.Mandant and ga.Artikelnummer = d.WEArtikelnummer and ga.AuspraegungID = d.WEAuspraegungID)) "
                     + " group by d.WEArtikelnummer, d.WEAuspraegungID OPTION (MAXRECURSION 32767);";

        return mandant.MainDevice.Query<RohstoffItem>(sql, new { Mandant = mandant.Id, artikelnummer, auspraegungId, keyValue });
    }

    /// <summary>
    /// Returns the distinct BelIDs of Rueckmeldungen with Typ 6 for the article variant. The inner
    /// join keeps only those with a Chargen row for the given charge.
    /// </summary>
    public static IEnumerable<int> GetFaBelege(Mandant mandant, string artikelnummer, int auspraegungId, string charge)
    {
        const string sql = @"select distinct r.BelId from ELBELORPpsRueckmeldungen r with (readuncommitted) inner join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) on rc.Mandant = r.Mandant and rc.RueckmeldungID = r.RueckmeldungID where r.Typ = 6 and r.Mandant = @Mandant and r.Artikelnummer = @artikelnummer and r.AuspraegungId = @auspraegungId and rc.Charge = @charge";

        return mandant.MainDevice.Query<int>(sql, new { Mandant = mandant.Id, artikelnummer, auspraegungId, charge });
    }

    /// <summary>
    /// Derives per-resource usage for one charge from the stored FaktorToFirstLevel of each
    /// Wareneinsatz row instead of from order quantities.
    /// </summary>
    public static IEnumerable<RohstoffItem> GetWareneinsatzItems(Mandant mandant, string artikelnummer, int auspraegungId, string charge)
    {
        // The existence check runs on the main device's own connection and transaction, so the
        // query is skipped entirely when the object is absent.
        if (!mandant.MainDevice.RealConnection().ObjectExists(mandant.MainDevice.RealTransaction(), "abaWareneinsatzChargen"))
        {
            return Enumerable.Empty<RohstoffItem>();
        }

        var key = $"{artikelnummer}::{auspraegungId}::{charge}";
        // RawKey takes the part of KeyValueLevel after its last ';' and cuts it at the first '::',
        // so 'A::0::C1;B::3::C2' gives 'B::3::C2' and then 'B'. Only direct Inhaltsstoff rows
        // qualify here; groups are not checked. per_bel sums factors per resource, variant, BelID
        // and RawKey. pro_level keeps a single order's value and averages several, e.g. 0.4 and
        // 0.6 give 0.5. The last step adds the RawKey values per resource and variant.
        var sql = @"WITH base AS (SELECT w.WEArtikelnummer, w.WEAuspraegungID, w.BelID, LEFT(CASE WHEN CHARINDEX(';', KeyValueLevel) > 0 THEN RIGHT(KeyValueLevel, CHARINDEX(';', REVERSE(KeyValueLevel)) - 1) ELSE KeyValueLevel END, CHARINDEX('::', CASE WHEN CHARINDEX(';', KeyValueLevel) > 0 THEN RIGHT(KeyValueLevel, CHARINDEX(';', REVERSE(KeyValueLevel)) - 1) ELSE KeyValueLevel END) - 1) AS RawKey, w.FaktorToFirstLevel FROM abaRvbWareneinsatzChargenIn AS w WHERE w.Mandant = @Mandant AND w.KeyValueFirstLevel = @key AND EXISTS(SELECT 1 FROM abaVerpackVerordnungInhaltsstoffeArtikel ia WHERE ia.Mandant = w.Mandant AND ia.Artikelnummer = w.WEArtikelnummer AND ia.AuspraegungID = w.WEAuspraegungID)), per_bel AS (SELECT WEArtikelnummer, WEAuspraegungID, BelID, RawKey as KeyLevelShort, SUM(FaktorToFirstLevel) AS FaktorBel FROM base GROUP BY WEArtikelnummer, WEAuspraegungID, BelID, RawKey), pro_level AS(SELECT WEArtikelnummer, WEAuspraegungID, KeyLevelShort, CASE WHEN COUNT(*) = 1 THEN SUM(FaktorBel) ELSE AVG(FaktorBel) END AS FaktorAggregiert FROM per_bel GROUP BY WEArtikelnummer, WEAuspraegungID, KeyLevelShort) SELECT WEArtikelnummer AS Ressourcenummer, WEAuspraegungID AS AuspraegungID, SUM(FaktorAggregiert) AS EinsatzMenge FROM pro_level GROUP BY WEArtikelnummer, WEAuspraegungID";

        return mandant.MainDevice.Query<RohstoffItem>(
            sql,
            new { Mandant = mandant.Id, key });
    }

    /// <summary>
    /// Lists the distinct production order ids behind the Wareneinsatz rows of one charge,
    /// restricted like GetWareneinsatzItems to resources with a direct Inhaltsstoff row.
    /// </summary>
    public static IEnumerable<int> GetWareneinsatzFaBelege(Mandant mandant, string artikelnummer, int auspraegungId, string charge)
    {
        if (!mandant.MainDevice.RealConnection().ObjectExists(mandant.MainDevice.RealTransaction(), "abaWareneinsatzChargen"))
        {
            return Enumerable.Empty<int>();
        }

        var key = $"{artikelnummer}::{auspraegungId}::{charge}";
        var sql = @"select distinct w.BelID from abaRvbWareneinsatzChargenIn w "
                  + @" where w.Mandant = @Mandant and w.KeyValueFirstLevel = @key "
                  + @" and exists (select top 1 -1 from abaVerpackVerordnungInhaltsstoffeArtikel ia where ia.Mandant = w.Mandant and ia.Artikelnummer = w.WEArtikelnummer and ia.AuspraegungID = w.WEAuspraegungID)";

        return mandant.MainDevice.Query<int>(
            sql,
            new { Mandant = mandant.Id, key });
    }

    /// <summary>
    /// Loads document rows summed per client, period, recipient, countries, article variant,
    /// charge, document date and charge creation date. With no document type codes configured, no
    /// query runs. periode must not be null because its Length is read; an empty array means all
    /// periods. A blank article or charge adds no filter.
    /// </summary>
    public static IEnumerable<VerpackVerordnungRecalcItem> GetDataBelege(Mandant mandant, int[] periode, string artikelnummer, int auspraegungId, string charge, short erfassungsart)
    {
        // Only 4100 selects the EK tables; every other value uses VK. The prefix is spliced into
        // the table names below.
        var abaP0oder100 = erfassungsart == 4100 ? "EK" : "VK";

        // The short is cast to Erfassungsart for the settings lookup, while the table prefix and
        // the extra filters compare the raw number.
        var belegartenVonMandanteneinstellungen = GetBelegartenVerpackVerordnung(mandant, (Erfassungsart) erfassungsart);
        if (belegartenVonMandanteneinstellungen == null || belegartenVonMandanteneinstellungen.Length == 0)
        {
            return Enumerable.Empty<VerpackVerordnungRecalcItem>();
        }

        // A1Land falls back to A0Land. ChargeErstellungsdatum is USER_ErstelltDatum or else
        // Belegdatum, converted to a dd.mm.yyyy string (style 104) and back, which drops the time.
        // Menge uses the charge quantity where a charge row exists and the position quantity
        // otherwise. Both sums are multiplied by GGGeliefertWirkung, so a value of -1 turns 10
        // into -10.
        var sql = "select b.Mandant, b.Periode, b.A0Empfaenger as Kto, b.A0Land, isnull(b.A1Land, b.A0Land) as A1Land,"
                  + $" bp.Artikelnummer, bp.AuspraegungID, bpc.Charge, b.Belegdatum as Liefertermin, convert(datetime, convert(varchar(10), isnull(c.USER_ErstelltDatum, b.Belegdatum), 104), 104) AS ChargeErstellungsdatum,"
                  + $" SUM(isnull(bpc.Menge, bp.Menge) * ba.GGGeliefertWirkung) AS Menge, SUM(bp.GesamtpreisInternEW * ba.GGGeliefertWirkung) AS GesamtpreisInternEW from ELBELOR{abaP0oder100}Belege b with (readuncommitted)"
                  + $" inner join ELBELOR{abaP0oder100}BelegePositionen bp with (readuncommitted) on bp.Mandant = b.Mandant and bp.BelID = b.BelID "
                  + $" inner join ELBELOR{abaP0oder100}Belegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen "
                  + $" inner join ELBELORKontokorrent k with (readuncommitted) on k.Mandant = b.Mandant and k.Kto = b.A0Empfaenger "
                  + $" inner join ELBELORArtikel a with (readuncommitted) on a.Mandant = bp.Mandant and a.Artikelnummer = bp.Artikelnummer "
                  + $" left join ELBELOR{abaP0oder100}BelegePositionenChargen bpc with (readuncommitted) on bpc.Mandant = bp.Mandant and bpc.BelPosID = bp.BelPosID "
                  + $" left join ELBELORChargen c with (readuncommitted) on c.Mandant = bp.Mandant and c.Artikel = bp.Artikelnummer and c.AuspraegungID = bp.AuspraegungID and c.Charge = bpc.Charge"
                  + " where b.Mandant = @Mandant and ba.Kennzeichen in @belegarten";
        
        // For 4000 only, accounts and articles flagged USER_OhneVerpackungStatistikmengen are left
        // out; NULL counts as not flagged.
        if (erfassungsart == 4000) sql += " and isnull(k.USER_OhneVerpackungStatistikmengen, 0) = 0 and isnull(a.USER_OhneVerpackungStatistikmengen, 0) = 0";

        if (periode.Length != 0) sql += " and b.Periode in @periode";
        if (!string.IsNullOrWhiteSpace(artikelnummer)) sql += " and bp.Artikelnummer = @artikelnummer and bp.AuspraegungID = @auspraegungId";
        // This filter also drops positions without a charge row, since their left-joined charge is
        // NULL.
        if (!string.IsNullOrWhiteSpace(charge)) sql += " and bpc.Charge = @charge";

        // For 4100 only, a position stays when its article variant has an Inhaltsstoff with Aktiv
        // = -1 or belongs to an active group with Inhaltsstoffe.
        if (erfassungsart == 4100)
        {
            sql += "  and (exists (select 1 from abaVerpackVerordnungInhaltsstoffeArtikel ia with (readuncommitted) "
                   + " inner join abaVerpackVerordnungInhaltsstoffe i with (readuncommitted) on i.Mandant = ia.Mandant and i.Inhaltsstoff = ia.Inhaltsstoff "
                   + " where i.Aktiv = -1 and ia.Mandant = bp.Mandant and ia.Artikelnummer = bp.Artikelnummer and ia.AuspraegungID = bp.AuspraegungID"
                   + " ) or exists (select 1 from abaVerpackVerordnungGruppen g with (readuncommitted)"
                   + "                inner join abaVerpackVerordnungGruppenInhaltsstoffe gi with (readuncommitted) on gi.Mandant = g.Mandant and gi.Gruppe = g.Gruppe "
                   + "                inner join abaVerpackVerordnungGruppenArtikel ga with (readuncommitted)  on ga.Mandant = g.Mandant and ga.Gruppe = g.Gruppe "
                   + "where g.Aktiv = -1 and ga.Mandant = bp.Mandant and ga.Artikelnummer = bp.Artikelnummer and ga.AuspraegungID = bp.AuspraegungID) )";
        }

        // The GROUP BY must repeat every non-aggregated select expression, including both isnull
        // and convert expressions, so a change to one list must be made in the other.
        sql += " group by b.Mandant, b.Periode, b.A0Empfaenger, b.A0Land, isnull(b.A1Land, b.A0Land), bp.Artikelnummer, bp.AuspraegungID, bpc.Charge, b.Belegdatum, convert(datetime, convert(varchar(10), isnull(c.USER_ErstelltDatum, b.Belegdatum), 104), 104)";
        
        // Each anonymous member name must match its @ placeholder; the belegarten array feeds the
        // in @belegarten list.
        return mandant.MainDevice.Query<VerpackVerordnungRecalcItem>(sql, new
        {
            Mandant = mandant.Id,
            periode,
            artikelnummer,
            auspraegungId,
            charge,
            belegarten = belegartenVonMandanteneinstellungen
        });
    }

    /// <summary>
    /// Reads BelegartenVerpackungEinkauf for Erfassungsart.Einkauf and BelegartenVerpackungVerkauf
    /// for any other value. A blank setting gives null, which the caller treats as no document
    /// types.
    /// </summary>
    private static string[] GetBelegartenVerpackVerordnung(Mandant mandant, Erfassungsart erfassungsart)
    {
        var kennzeichen = erfassungsart == Erfassungsart.Einkauf
            ? ConversionHelper.ToString(mandant.PropertyManager.GetValue((int)Mandanteneinstellungen.BelegartenVerpackungEinkauf))
            : ConversionHelper.ToString(mandant.PropertyManager.GetValue((int)Mandanteneinstellungen.BelegartenVerpackungVerkauf));

        if (string.IsNullOrWhiteSpace(kennzeichen))
        {
            return null;
        }

        // For example, ' VA, ,VL,' splits into ' VA', ' ' and 'VL', and trimming and the length
        // check leave VA and VL.
        return kennzeichen.Split([','], StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).Where(s => s.Length > 0).ToArray();
    }
}
