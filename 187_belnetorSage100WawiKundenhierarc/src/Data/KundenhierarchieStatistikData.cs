/*
 * Builds and runs a sales-statistics query that totals quantity and revenue per customer and
 * article, with an optional comparison period, and stores the result rows in a work table keyed by
 * client and connection. Get asks GetRecordsource for the SQL text and runs it with a parameter
 * object whose names match the @placeholders. GetRecordsource joins the select columns, four
 * correlated subqueries, the joins, the WHERE text from GetRecordsourceClause and the GROUP BY
 * text from GetRecordsourceGroupBy. Insert(list) deletes this client's and connection's rows, then
 * inserts every item inside one transaction.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Sage100.Wawi.Kundenhierarchie.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using Renlarex.Core.Tools;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.Data
{
    public static class KundenhierarchieStatistikData
    {
        /// <summary>
        /// Removes only the rows of the current Mandant and connection ID, so separate connections
        /// keep separate result sets in the same table. Using _table and _clause before their
        /// declarations works because const values are fixed at compile time.
        /// </summary>
        private static readonly string _deleteStatement = "DELETE FROM " + _table + " WHERE " + _clause;
        private const string _table = "tabaKundenhierarchieStatistik";
        private const string _clause = "(Mandant = @mandant) AND (ConnID = @connId)";

        /// <summary>
        /// Mengeart CU = -1
        /// </summary>
        private const short _abaAbfMengeartCu = -1;

        /// <summary>
        /// Property key passed to PropertyManager.GetValue in GetRecordsource; the value read with
        /// it decides which unit the Menge2 columns describe.
        /// </summary>
        private const int _manprop_UMRECHNUNG_FACTOR = 250205501;

        /// <summary>
        /// Returns one item per result row of the generated query. clauseArtGrpSelect, when not
        /// blank, is ANDed into the WHERE text as raw SQL in place of the Artikelgruppe range.
        /// </summary>
        public static List<KundenhierarchieStatistikItem> Get(Mandant mandant, KundenhierarchieRequestPropItem requestProp, string clauseArtGrpSelect = "")
        {
            var recordsource = GetRecordsource(mandant, requestProp, clauseArtGrpSelect);
            // The object always carries every filter value, but the SQL text references only the
            // placeholders whose condition was actually added.
            var param = new { manId = mandant.Id, kundeVon = requestProp.KundeVon, kundeBis = requestProp.KundeBis, kundengruppeVon = requestProp.KundengruppeVon, kundengruppeBis = requestProp.KundengruppeBis, artikelnummerVon = requestProp.ArtikelnummerVon, artikelnummerBis = requestProp.ArtikelnummerBis, inlet = requestProp.Inlet, kontor = requestProp.Kontor, zentrale = requestProp.Zentrale, intZentrale = requestProp.IntZentrale, artikelgruppeVon = requestProp.ArtikelgruppeVon, artikelgruppeBis = requestProp.ArtikelgruppeBis, datumVon = requestProp.DatumVon, datumBis = requestProp.DatumBis, vergleichsdatumVon = requestProp.VergleichsdatumVon, vergleichsdatumBis = requestProp.VergleichsdatumBis };
            var items = GenericDeviceDapper.Query<KundenhierarchieStatistikItem>(mandant.MainDevice, recordsource, param).ToList();
            return items;
        }

        public static string GetRecordsource(Mandant mandant, KundenhierarchieRequestPropItem requestProp, string clauseArtGrpSelect = "")
        {
            var recordsource = string.Empty;
            var clauseDate = string.Empty;
            var clauseDateVergleich = string.Empty;
            // The values 0, 2, 3 and -1 each select Menge2Umrechnung, Menge2Einheit and Menge2NKS
            // from a different source; any other value selects none of the three.
            // GetRecordsourceGroupBy branches on the same values.
            var umrechnung = ConversionHelper.ToInt16(mandant.PropertyManager.GetValue(_manprop_UMRECHNUNG_FACTOR));

            // Date bounds use the KHKVKBel alias, which the subqueries define for KHKVKBelege. If
            // only DatumBis is set, the result is " KHKVKBel.Belegdatum <= @datumBis". If both are
            // set, the result is the lower bound, then AND, then the upper bound.
            if (!Info.IsNullOrEmpty(requestProp.DatumVon))
                clauseDate = " KHKVKBel.Belegdatum >= @datumVon";
            if (!Info.IsNullOrEmpty(requestProp.DatumBis))
                clauseDate += string.IsNullOrWhiteSpace(clauseDate) ? " KHKVKBel.Belegdatum <= @datumBis" : " AND KHKVKBel.Belegdatum <= @datumBis";
            // The comparison clause is built only while Vergleichsdatum is set. Otherwise
            // clauseDateVergleich stays empty, and neither the comparison subqueries nor the
            // comparison condition is emitted.
            if (requestProp.Vergleichsdatum)
            {
                if (!Info.IsNullOrEmpty(requestProp.VergleichsdatumVon))
                    clauseDateVergleich = " KHKVKBel.Belegdatum >= @vergleichsdatumVon";
                if (!Info.IsNullOrEmpty(requestProp.VergleichsdatumBis))
                    clauseDateVergleich += string.IsNullOrWhiteSpace(clauseDateVergleich) ? " KHKVKBel.Belegdatum <= @vergleichsdatumBis" : " AND KHKVKBel.Belegdatum <= @vergleichsdatumBis";
            }

            recordsource = "SELECT ELBELORStatVK.Artikel AS Artikel, ELBELORArtikel.Artikelnummer AS Artikelnummer, ELBELORArtikel.Matchcode AS Matchcode, ELBELORArtikelgruppen.TempSelectKey AS ArtikelgruppeTempSelectKey, ELBELORArtikelgruppen.Artikelgruppe AS Artikelgruppe, ELBELORStatVK.Kunde AS Kunde";
            recordsource += ", KHKVKBelege.USER_Kunde AS Inlet, KHKVKBelege.USER_Kontor AS Kontor, KHKVKBelege.USER_Zentrale AS Zentrale, KHKVKBelege.USER_intZentrale AS IntZentrale";
            if (umrechnung == 0)   /*Basiseinheit*/
                recordsource += ", KHKVKBelegePositionen.MengeBasiseinheit AS Menge2Einheit, KHKVKBelegePositionen.MengeBasisNKS AS Menge2NKS, ISNULL(KHKVKBelegePositionen.MengeVKUmrechnung, 1) AS Menge2Umrechnung";
            else if (umrechnung == 2)  /*Verkaufspreisbasis*/
                recordsource += ", ISNULL(KHKVKBelegePositionen.MengeVPUmrechnung, 1) AS Menge2Umrechnung, KHKVKBelegePositionen.MengeVPEinheit AS Menge2Einheit, KHKVKBelegePositionen.MengeVPNKS AS Menge2NKS";
            else if (umrechnung == 3)  /*Lagereinheit*/
                recordsource += ", ISNULL(ELBELORArtikel.UmrechnungsFaktorLME, 1) AS Menge2Umrechnung, ELBELORArtikel.Lagermengeneinheit AS Menge2Einheit, ELBELORArtikel.DezimalstellenLager AS Menge2NKS";
            else if (umrechnung == _abaAbfMengeartCu)  /*Certified Unit*/
            {
                // When a USER_ column is missing on ELBELORArtikel, the constant 1 is selected
                // under the same alias, so the result keeps its column names. Each CheckFieldExist
                // call is a separate catalog query.
                if (CheckFieldExist(mandant, "USER_CUinVKME", "ELBELORArtikel"))
                    recordsource += ", ISNULL(ELBELORArtikel.USER_CUinVKME, 1) AS Menge2Umrechnung";
                else
                    recordsource += ", 1 AS Menge2Umrechnung";
                if (CheckFieldExist(mandant, "USER_VerbraucherEinheitME", "ELBELORArtikel"))
                    recordsource += ", ELBELORArtikel.USER_VerbraucherEinheitME AS Menge2Einheit";
                else
                    recordsource += ", 1 AS Menge2Einheit";
                recordsource += ", ELBELORArtikel.DezimalstellenVK AS Menge2NKS";
            }
            else if (Info.IsNullOrEmpty(umrechnung)) /*Verkaufspreiseinheit*/
            { }
            // The sales-unit columns are selected for every unit setting, with ISNULL turning a
            // missing conversion factor into 1. They match the fixed second line of the GROUP BY.
            recordsource += ", ISNULL(KHKVKBelegePositionen.MengeVKUmrechnung, 1) AS MengeUmrechnung, KHKVKBelegePositionen.MengeVKEinheit AS MengeEinheit, KHKVKBelegePositionen.MengeVKNKS AS MengeNKS";
            // Each subquery sums over its own join and is tied to the outer row only by customer
            // and article. Its totals therefore ignore the outer customer-group, Inlet, Kontor,
            // Zentrale and article-group filters and cover only the period of the clause passed
            // in.
            recordsource += GetRecordsourceSubMenge(mandant, clauseDate);
            recordsource += GetRecordsourceSubUmsatz(mandant, clauseDate);
            if (requestProp.Vergleichsdatum)
            {
                recordsource += GetRecordsourceSubVergleichMenge(mandant, clauseDateVergleich);
                recordsource += GetRecordsourceSubVergleichUmsatz(mandant, clauseDateVergleich);
            }
            // All joins are INNER, so statistic rows without a matching article, document
            // position, document or article group are dropped. READUNCOMMITTED reads without
            // waiting on locks and may see uncommitted rows.
            recordsource += " FROM  ELBELORStatVK WITH(READUNCOMMITTED) INNER JOIN ELBELORArtikel WITH(READUNCOMMITTED) ON ELBELORStatVK.Mandant = ELBELORArtikel.Mandant AND ELBELORStatVK.Artikel = ELBELORArtikel.Artikelnummer";
            recordsource += " INNER JOIN KHKVKBelegePositionen WITH(READUNCOMMITTED)  ON ELBELORStatVK.BelPosId = KHKVKBelegePositionen.BelPosID AND ELBELORStatVK.Mandant = KHKVKBelegePositionen.Mandant";
            recordsource += " INNER JOIN KHKVKBelege WITH(READUNCOMMITTED) ON KHKVKBelegePositionen.BelID = KHKVKBelege.BelID AND KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant";
            // The article group must match on Artikelgruppe, Hauptartikelgruppe and
            // Vaterartikelgruppe together.
            recordsource += " INNER JOIN ELBELORArtikelgruppen WITH(READUNCOMMITTED) ON ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe " +
                            " AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe " +
                            " AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe";
            recordsource += GetRecordsourceClause(mandant, requestProp, clauseDate, clauseDateVergleich, clauseArtGrpSelect);
            // GROUP BY is appended last and receives the same umrechnung, so its expressions line
            // up with the non-aggregated select list.
            recordsource += GetRecordsourceGroupBy(mandant, umrechnung);

            // The complete SQL text is written to the verbose trace log on each build.
            TraceLog.LogVerbose(recordsource);

            return recordsource;
        }

        /// <summary>
        /// SQL Server requires every non-aggregated select expression to appear here, so each
        /// branch must list exactly what GetRecordsource selects for the same umrechnung value. The
        /// subquery columns need no entry because they are aggregates correlated on the grouped
        /// Kunde and Artikel.
        /// </summary>
        private static string GetRecordsourceGroupBy(Mandant mandant, short umrechnung)
        {
            var groupBy = " GROUP BY ELBELORStatVK.Artikel, ELBELORArtikel.Artikelnummer, ELBELORArtikel.Matchcode, ELBELORArtikelgruppen.TempSelectKey, ELBELORArtikelgruppen.Artikelgruppe, ELBELORStatVK.Kunde";
            groupBy += ", ISNULL(KHKVKBelegePositionen.MengeVKUmrechnung, 1), KHKVKBelegePositionen.MengeVKEinheit, KHKVKBelegePositionen.MengeVKNKS";
            if (umrechnung == 0)  //  Basiseinheit
            {
                groupBy += ", KHKVKBelegePositionen.MengeBasiseinheit, KHKVKBelegePositionen.MengeBasisNKS";
            }
            else if (umrechnung == 2)  //  Verkaufspreisbasis
            {
                groupBy += ", ISNULL(KHKVKBelegePositionen.MengeVPUmrechnung, 1), KHKVKBelegePositionen.MengeVPEinheit, KHKVKBelegePositionen.MengeVPNKS";
            }
            else if (umrechnung == 3)  //  Lagereinheit
            {
                groupBy += ", ISNULL(ELBELORArtikel.UmrechnungsFaktorLME, 1), ELBELORArtikel.Lagermengeneinheit, ELBELORArtikel.DezimalstellenLager";
            }
            else if (umrechnung == _abaAbfMengeartCu)  //  Certified Unit
            {
                // When a USER_ field is absent, the select list uses the constant 1 instead, which
                // needs no grouping, so nothing is appended for that field.
                if (CheckFieldExist(mandant, "USER_CUinVKME", "ELBELORArtikel"))
                    groupBy += ", ISNULL(ELBELORArtikel.USER_CUinVKME, 1)";
                if (CheckFieldExist(mandant, "USER_VerbraucherEinheitME", "ELBELORArtikel"))
                    groupBy += ", ELBELORArtikel.USER_VerbraucherEinheitME";
                groupBy += ", ELBELORArtikel.DezimalstellenVK";
            }
            else if (Info.IsNullOrEmpty(umrechnung))  //  Verkaufspreiseinheit
            { }
            // These document columns are selected as Inlet, Kontor, Zentrale and IntZentrale, so
            // they are grouped in every case.
            groupBy += ", KHKVKBelege.USER_Kunde, KHKVKBelege.USER_Kontor, KHKVKBelege.USER_Zentrale, KHKVKBelege.USER_intZentrale";
            return groupBy;
        }

        /// <summary>
        /// Starts with the Mandant condition and appends one AND term for each string filter that
        /// is not null or whitespace. Von/Bis pairs use &gt;= and &lt;=, so both bounds are
        /// inclusive, and the four hierarchy fields use equality.
        /// </summary>
        private static string GetRecordsourceClause(Mandant mandant, KundenhierarchieRequestPropItem requestProp, string clauseDate, string clauseDateVergleich, string clauseArtGrpSelect = "")
        {
            var recordsourceClause = " WHERE ELBELORStatVK.Mandant = @manId ";

            if (!string.IsNullOrWhiteSpace(requestProp.KundeVon))
                recordsourceClause += " AND ELBELORStatVK.Kunde >= @kundeVon";
            if (!string.IsNullOrWhiteSpace(requestProp.KundeBis))
                recordsourceClause += " AND ELBELORStatVK.Kunde <= @kundeBis";
            if (!string.IsNullOrWhiteSpace(requestProp.KundengruppeVon))
                recordsourceClause += " AND ELBELORStatVK.Kundengruppe >= @kundengruppeVon";
            if (!string.IsNullOrWhiteSpace(requestProp.KundengruppeBis))
                recordsourceClause += " AND ELBELORStatVK.Kundengruppe <= @kundengruppeBis";
            if (!string.IsNullOrWhiteSpace(requestProp.ArtikelnummerVon))
                recordsourceClause += " AND ELBELORStatVK.Artikel >= @artikelnummerVon";
            if (!string.IsNullOrWhiteSpace(requestProp.ArtikelnummerBis))
                recordsourceClause += " AND ELBELORStatVK.Artikel <= @artikelnummerBis";
            if (!string.IsNullOrWhiteSpace(requestProp.Inlet))
                recordsourceClause += " AND KHKVKBelege.USER_Kunde = @inlet";
            if (!string.IsNullOrWhiteSpace(requestProp.Kontor))
                recordsourceClause += " AND KHKVKBelege.USER_Kontor = @kontor";
            if (!string.IsNullOrWhiteSpace(requestProp.Zentrale))
                recordsourceClause += " AND KHKVKBelege.USER_Zentrale = @zentrale";
            if (!string.IsNullOrWhiteSpace(requestProp.IntZentrale))
                recordsourceClause += " AND KHKVKBelege.USER_intZentrale = @intZentrale";
            //Artikelgruppen Hierarchischer Key verwenden
            if (!string.IsNullOrWhiteSpace(clauseArtGrpSelect))
                recordsourceClause = SqlStrings.ClauseAnd(recordsourceClause, clauseArtGrpSelect, true);
            else
            {
                // The Artikelgruppe range applies only when no clauseArtGrpSelect is passed. It
                // filters on the document position's Artikelgruppe, not on the joined article
                // group table.
                if (!string.IsNullOrWhiteSpace(requestProp.ArtikelgruppeVon))
                    recordsourceClause += " AND KHKVKBelegePositionen.Artikelgruppe >= @artikelgruppeVon";
                if (!string.IsNullOrWhiteSpace(requestProp.ArtikelgruppeBis))
                    recordsourceClause += " AND KHKVKBelegePositionen.Artikelgruppe <= @artikelgruppeBis";
            }

            // With both periods, rows from either period qualify: AND ((main) OR (comparison));
            // with the comparison period alone: AND (comparison). Parentheses are opened and
            // closed across the two blocks, so changing one block requires the other.
            if (clauseDate.Length > 0)
            {
                // The & operator evaluates both operands here with the same result as &&. With all
                // four dates set, this block yields " AND (( KHKVKBel.Belegdatum >= @datumVon AND
                // KHKVKBel.Belegdatum <= @datumBis)", and the next block appends " OR (
                // ...@vergleichsdatumBis))".
                if (requestProp.Vergleichsdatum & clauseDateVergleich.Length > 0)
                    recordsourceClause += " AND ((" + clauseDate.ToString().CustomReplace("KHKVKBelege.", "KHKVKBel.");
                else
                    recordsourceClause += " AND (" + clauseDate.ToString().CustomReplace("KHKVKBelege.", "KHKVKBel.");
                recordsourceClause += ")";
            }

            if (requestProp.Vergleichsdatum & clauseDateVergleich.Length > 0)
            {
                // With no main dates, only the comparison text is added, for example " AND (
                // KHKVKBel.Belegdatum >= @vergleichsdatumVon)", and no extra bracket is closed.
                recordsourceClause += (clauseDate.Length > 0 ? " OR (" : " AND (") + clauseDateVergleich.ToString().CustomReplace("KHKVKBelege.", "KHKVKBel.");
                recordsourceClause += ")";
                if (clauseDate.Length > 0)
                    recordsourceClause += ")";
            }

            return recordsourceClause;
        }

        /// <summary>
        /// Correlated subquery that sums Menge over every statistic row of the outer row's customer
        /// and article in the Mandant and converts the sum to Money. It is limited to the main
        /// period only when clauseDate is non-empty; otherwise it totals all dates.
        /// </summary>
        private static string GetRecordsourceSubMenge(Mandant mandant, string clauseDate)
        {
            string sqlSubQuery = ", (SELECT CONVERT(Money,Sum(ELBELORStatVK_Sub.Menge)) FROM ELBELORStatVK AS ELBELORStatVK_Sub " +
                                 "INNER JOIN KHKVKBelegePositionen AS VKBelPos " +
                                 " ON ELBELORStatVK_Sub.BelPosId = VKBelPos.BelPosID AND ELBELORStatVK_Sub.Mandant = VKBelPos.Mandant " +
                                 "INNER JOIN KHKVKBelege AS KHKVKBel ON VKBelPos.BelID = KHKVKBel.BelID AND VKBelPos.Mandant = KHKVKBel.Mandant " +
                                 " WHERE KHKVKBel.Mandant = @manId AND ELBELORStatVK_Sub.Kunde= ELBELORStatVK.Kunde AND ELBELORStatVK_Sub.Artikel = ELBELORStatVK.Artikel";
            if (clauseDate.Length > 0)
                sqlSubQuery += " AND " + clauseDate;
            sqlSubQuery += ") AS Menge";
            return sqlSubQuery;
        }

        /// <summary>
        /// Same shape as the quantity subquery but limited by the comparison clause. When that
        /// clause is empty, VergleichsMenge covers all dates.
        /// </summary>
        private static string GetRecordsourceSubVergleichMenge(Mandant mandant, string clauseDateVergleich)
        {
            string sqlSubQuery = ", (SELECT CONVERT(Money,Sum(ELBELORStatVK_Sub.Menge)) FROM ELBELORStatVK AS ELBELORStatVK_Sub " +
                                 "INNER JOIN KHKVKBelegePositionen AS VKBelPos " +
                                 " ON ELBELORStatVK_Sub.BelPosId = VKBelPos.BelPosID AND ELBELORStatVK_Sub.Mandant = VKBelPos.Mandant " +
                                 "INNER JOIN KHKVKBelege AS KHKVKBel ON VKBelPos.BelID = KHKVKBel.BelID AND VKBelPos.Mandant = KHKVKBel.Mandant " +
                                 " WHERE KHKVKBel.Mandant = @manId AND ELBELORStatVK_Sub.Kunde= ELBELORStatVK.Kunde AND ELBELORStatVK_Sub.Artikel = ELBELORStatVK.Artikel";
            if (clauseDateVergleich.Length > 0)
                sqlSubQuery += " AND " + clauseDateVergleich;
            sqlSubQuery += ") AS VergleichsMenge";
            return sqlSubQuery;
        }

        /// <summary>
        /// Same shape as the quantity subquery but sums Umsatz, filtered by the main period.
        /// </summary>
        private static string GetRecordsourceSubUmsatz(Mandant mandant, string clauseDate)
        {
            string sqlSubQuery = ", (SELECT CONVERT(Money,Sum(ELBELORStatVK_Sub.Umsatz)) FROM ELBELORStatVK AS ELBELORStatVK_Sub " +
                                 "INNER JOIN KHKVKBelegePositionen AS VKBelPos " +
                                 " ON ELBELORStatVK_Sub.BelPosId = VKBelPos.BelPosID AND ELBELORStatVK_Sub.Mandant = VKBelPos.Mandant " +
                                 "INNER JOIN KHKVKBelege AS KHKVKBel ON VKBelPos.BelID = KHKVKBel.BelID AND VKBelPos.Mandant = KHKVKBel.Mandant " +
                                 " WHERE KHKVKBel.Mandant = @manId AND ELBELORStatVK_Sub.Kunde= ELBELORStatVK.Kunde AND ELBELORStatVK_Sub.Artikel = ELBELORStatVK.Artikel";
            if (clauseDate.Length > 0)
                sqlSubQuery += " AND " + clauseDate;
            sqlSubQuery += ") AS Umsatz";
            return sqlSubQuery;
        }

        /// <summary>
        /// Sums Umsatz under the comparison clause into VergleichsUmsatz. With an empty clause, no
        /// date limit applies.
        /// </summary>
        private static string GetRecordsourceSubVergleichUmsatz(Mandant mandant, string clauseDateVergleich)
        {
            string sqlSubQuery = ", (SELECT CONVERT(Money,Sum(ELBELORStatVK_Sub.Umsatz)) FROM ELBELORStatVK AS ELBELORStatVK_Sub " +
                                 "INNER JOIN KHKVKBelegePositionen AS VKBelPos " +
                                 " ON ELBELORStatVK_Sub.BelPosId = VKBelPos.BelPosID AND ELBELORStatVK_Sub.Mandant = VKBelPos.Mandant " +
                                 "INNER JOIN KHKVKBelege AS KHKVKBel ON VKBelPos.BelID = KHKVKBel.BelID AND VKBelPos.Mandant = KHKVKBel.Mandant " +
                                 " WHERE KHKVKBel.Mandant = @manId AND ELBELORStatVK_Sub.Kunde= ELBELORStatVK.Kunde AND ELBELORStatVK_Sub.Artikel = ELBELORStatVK.Artikel";
            if (clauseDateVergleich.Length > 0)
                sqlSubQuery += " AND " + clauseDateVergleich;
            sqlSubQuery += ") AS VergleichsUmsatz";
            return sqlSubQuery;
        }

        /// <summary>
        /// Returns true as soon as the catalog query yields a row. It returns false when there is
        /// no row or when any exception occurs, so a failed lookup counts as a missing column.
        /// </summary>
        public static bool CheckFieldExist(Mandant mandant, string field, string table)
        {
            StringBuilder sqlScript = new StringBuilder();
            try
            {
                sqlScript.Append("SELECT dbo.sysobjects.name AS Name, dbo.syscolumns.name AS ColumnName");
                sqlScript.Append(" FROM dbo.syscolumns INNER JOIN dbo.sysobjects");
                sqlScript.Append(" ON dbo.syscolumns.id = dbo.sysobjects.id");
                // Table and column names are passed through SqlStrings.ToSqlString and formatted
                // into the text rather than bound as parameters.
                sqlScript.AppendFormat(" WHERE (dbo.sysobjects.name = {0}) AND (dbo.syscolumns.name = {1})", SqlStrings.ToSqlString(table), SqlStrings.ToSqlString(field));

                using (IGenericReader dr = mandant.MainDevice.GenericConnection.ExecuteReader(sqlScript.ToString()))
                {
                    while (dr.Read())
                        return true;
                }
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// success marks a transaction that is open and not yet committed. It becomes true after
        /// BeginTransaction and false after commit, so the finally block rolls back when the
        /// delete, an insert or the commit threw. The method returns the inverse, so it is true
        /// after a commit.
        /// </summary>
        public static bool Insert(Mandant mandant, List<KundenhierarchieStatistikItem> items)
        {
            var success = false;
            try
            {
                mandant.MainDevice.GenericConnection.BeginTransaction();
                success = true;
                GenericDeviceDapper.Execute(mandant.MainDevice, _deleteStatement, new { mandant = mandant.Id, connId = mandant.MultiUserServiceMain.ConnectionId });
                // Each item runs its own INSERT. The first failing insert throws out of ForEach,
                // and the remaining items are skipped.
                items.ForEach(p => Insert(mandant, p));
                if (success)
                    mandant.MainDevice.GenericConnection.CommitTransaction();
                success = false;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            finally
            {
                if (success)
                    mandant.MainDevice.GenericConnection.RollbackTransaction();
            }
            return !success;
        }

        /// <summary>
        /// Overwrites the item's Mandant and ConnId with the current values, so the row falls under
        /// the delete clause of the next run. The caller's item object is changed.
        /// </summary>
        public static void Insert(Mandant mandant, KundenhierarchieStatistikItem item)
        {
            item.Mandant = mandant.Id;
            item.ConnId = mandant.MultiUserServiceMain.ConnectionId;
            GenericDeviceDapper.Execute(mandant.MainDevice, InsertStatement(), item);
        }

        /// <summary>
        /// The column list comes from SqlBuilder applied to a new default item, and the statement
        /// is rebuilt for every single insert.
        /// </summary>
        private static string InsertStatement()
        {
            return SqlBuilder.GetSqlInsertString(new KundenhierarchieStatistikItem(), _table);
        }
    }
}
