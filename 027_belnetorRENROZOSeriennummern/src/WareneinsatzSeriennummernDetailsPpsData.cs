/*
 * Maintains per-serial usage rows for production feedbacks in two tables:
 * abaWareneinsatzSeriennummernDetailsFM, filled from Fertigmeldung and Verschnitt feedbacks, and
 * abaWareneinsatzSeriennummernDetailsMA, filled from Material and Verschnitt feedbacks. Rows come
 * from ELBELORPpsRueckmeldungen joined with their serial numbers. There is one row per Mandant,
 * feedback, article, variant, serial and BelID, and KeyValue is built as
 * Artikelnummer::AuspraegungID::Seriennummer. Rebuild deletes the rows of the given BelIDs from
 * both tables, then runs the two insert methods four times. Get, Save and Delete each work on one
 * table, which GetTable picks from the feedback type.
 */
using Dapper;
using System.Data;
using System.Collections.Generic;
using System.Linq;

using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public static class WareneinsatzSeriennummernDetailsPpsData
    {
        private const string TableFM = "abaWareneinsatzSeriennummernDetailsFM";
        private const string TableMA = "abaWareneinsatzSeriennummernDetailsMA";

        public static IEnumerable<WareneinsatzSeriennummernDetailsPpsItem> Get(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzSeriennummerPpsRueckmeldungTyp rueckmeldungTyp, HashSet<int> belIds, string keyValue)
        {
            // An empty belIds set makes Dapper's in-list match nothing, so the result is empty.
            var sql = $"select * from {GetTable(new[] { rueckmeldungTyp })} with (readuncommitted) where Mandant = @Mandant and BelID in @BelIds";
            // A null, empty or whitespace keyValue drops the key filter, so every key of those
            // BelIDs is returned.
            if (!string.IsNullOrWhiteSpace(keyValue))
                sql += " and KeyValue = @keyValue";
            return conn.Query<WareneinsatzSeriennummernDetailsPpsItem>(sql, new { Mandant = manId, keyValue = keyValue, BelIds = belIds }, trans);
        }

        public static WareneinsatzSeriennummernDetailsPpsItem Get(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzSeriennummerPpsRueckmeldungTyp rueckmeldungTyp, HashSet<int> belIds, string keyValue, int rueckmeldungId)
        {
            var result = Get(conn, trans, manId, rueckmeldungTyp, belIds, keyValue);
            // Loads every row for the BelIDs and key, then picks the feedback in memory; the
            // result is null when no row has this RueckmeldungID.
            return result.FirstOrDefault(f => f.RueckmeldungID == rueckmeldungId);
        }

        /// <summary>
        /// Upsert keyed on client, feedback ID and key, as one feedback holds a row per serial. The
        /// statement is built again on each call.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, WareneinsatzSeriennummernDetailsPpsItem item, WareneinsatzSeriennummerPpsRueckmeldungTyp rueckmeldungTyp)
        {
            // The item must carry Mandant, RueckmeldungID and KeyValue, because these bind the
            // match. The table follows rueckmeldungTyp, so a Verschnitt item is saved to the FM
            // table.
            var clause = $"Mandant = @Mandant and RueckmeldungID = @RueckmeldungID and KeyValue = @KeyValue";
            string statement = SqlBuilder.GetSqlUpsertString<WareneinsatzSeriennummernDetailsPpsItem>(conn, trans, GetTable(new[] { rueckmeldungTyp }), clause, null, null, false);
            conn.Execute(statement, item, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, int rueckmeldungId, WareneinsatzSeriennummerPpsRueckmeldungTyp rueckmeldungTyp)
        {
            var sql = $"delete {GetTable(new[] { rueckmeldungTyp })} where Mandant = @Mandant";
            // An empty belIds set adds no BelID filter, so the delete covers the whole Mandant;
            // this differs from Get, where an empty set matches nothing.
            if (belIds.Count > 0)
                sql += "  and BelID in @BelIds";

            // A rueckmeldungId of 0 or below deletes every feedback in scope.
            if (rueckmeldungId > 0)
                sql += " and RueckmeldungID = @rueckmeldungId";
            conn.Execute(sql, new { Mandant = manId, BelIds = belIds, rueckmeldungId = rueckmeldungId }, trans);
        }

        public static void Rebuild(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds)
        {
            // Both tables are cleared first because the inserts skip any row that already exists
            // for the same feedback and serial. Without the delete, stale rows would remain and
            // changed ones would not be rewritten. Passing 0 as rueckmeldungId removes all
            // feedbacks of the BelIDs.
            Delete(conn, trans, manId, belIds, 0, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung);
            Delete(conn, trans, manId, belIds, 0, WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial);

            // Fertigmeldung rows go to FM, except serials that also have a Verschnitt in the same
            // BelID; the next call adds the Verschnitt feedbacks to FM. Example: serial S with
            // both a Fertigmeldung and a Verschnitt in BelID 5 reaches FM only through the
            // Verschnitt feedback.
            WareneinsatzPpsRueckmeldungItemsRebuildFertigmeldung(conn, trans, manId, belIds, new[] { WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung });
            WareneinsatzPpsRueckmeldungItemsRebuildFertigmeldung(conn, trans, manId, belIds, new[] { WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypVerschnitt });
            // Material rows enter MA with a positive Menge, and Verschnitt rows use factor -1 so
            // they count negative. For example, one joined serial row gives Menge 1 for a Material
            // feedback and -1 for a Verschnitt.
            WareneinsatzPpsRueckmeldungItemsRebuildMaterial(conn, trans, manId, belIds, new[] { WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial }, 1);
            WareneinsatzPpsRueckmeldungItemsRebuildMaterial(conn, trans, manId, belIds, new[] { WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypVerschnitt }, -1);
        }

        /// <summary>
        /// Rebuild wareneinsatzdetails für eine oder meherere RMs
        /// </summary>
        public static void WareneinsatzPpsRueckmeldungItemsRebuildFertigmeldung(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, WareneinsatzSeriennummerPpsRueckmeldungTyp[] rueckmeldungTyp)
        {
            // Always inserts into the FM table, whatever types are passed. Groups by Mandant,
            // feedback, article, variant, serial and BelID, takes the earliest DatumZeitStart as
            // Datum and a fixed Menge of 1, and skips feedbacks whose Menge is 0. An empty belIds
            // set leaves out the BelID filter, so the whole Mandant is read. For article A1,
            // variant 3 and serial X9, KeyValue becomes 'A1::3::X9'.
            var sql = @"insert into abaWareneinsatzSeriennummernDetailsFM (Mandant, RueckmeldungID, Artikelnummer, AuspraegungID, Seriennummer, KeyValue, BelID, Datum, Menge) select distinct r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, CONVERT(varchar(max), r.Artikelnummer + '::' + convert(varchar(10), r.AuspraegungID) + '::' + rs.Seriennummer) AS KeyValue, r.BelID, MIN(r.DatumZeitStart) AS Datum, 1 AS Menge from ELBELORPpsRueckmeldungen r inner join ELBELORPpsRueckmeldungenSerienNr rs on rs.Mandant = r.Mandant and rs.RueckmeldungID = r.RueckmeldungID where r.Typ in @RueckmeldungTyp and r.Mandant = @Mandant and r.Menge != 0 " + (belIds.Count > 0 ? " and r.BelID in @BelIds" : "");
            // Ausschluss Wenn nur Fertigmeldung, dann Ausschluss von Fertigmeldungen, wo  im selben BelID ein Verschnitt mit derselben Seriennummer existiert
            if (rueckmeldungTyp.Contains(WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung))
            { 
                // The Verschnitt type is written into the SQL as a number taken from the PpsRmTyp
                // enum, while the requested types arrive through the Dapper list parameter.
                sql +=
                    $@" and not exists (select 1 from ELBELORPpsRueckmeldungen rSub
                    inner join ELBELORPpsRueckmeldungenSerienNr rsSub on rsSub.Mandant = rSub.Mandant and rsSub.RueckmeldungID = rSub.RueckmeldungID
                    where rSub.Mandant = r.Mandant AND rSub.BelID = r.BelID AND rSub.Artikelnummer = r.Artikelnummer AND rSub.AuspraegungID = r.AuspraegungID
                     and rsSub.Seriennummer = rs.Seriennummer AND rSub.Typ = {(short)PpsRmTyp.Verschnitt}
    )";
            }

            // Skips rows that FM already holds for the same feedback, article, variant and serial,
            // so repeated runs add only missing rows.
            sql +=
                    $@" and not exists (select 1 from abaWareneinsatzSeriennummernDetailsFM w where w.Mandant = r.Mandant and w.Artikelnummer = r.Artikelnummer and w.AuspraegungID = r.AuspraegungID
                    and w.Seriennummer = rs.Seriennummer and w.RueckmeldungID = r.RueckmeldungID) group by r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, r.BelID";
            conn.Execute(sql, new { Mandant = manId, RueckmeldungTyp = rueckmeldungTyp, BelIds = belIds }, trans);
        }

        /// <summary>
        /// Rebuild wareneinsatzdetails für eine oder meherere RMs
        /// </summary>
        public static void WareneinsatzPpsRueckmeldungItemsRebuildMaterial(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, WareneinsatzSeriennummerPpsRueckmeldungTyp[] rueckmeldungTyp, short factor)
        {
            // Always inserts into the MA table. Menge is the number of joined serial rows in a
            // group times factor, so two rows give 2 with factor 1 or -2 with factor -1. Otherwise
            // the select matches the Fertigmeldung version, including skipping feedbacks whose
            // Menge is 0.
            var sql = $@"insert into abaWareneinsatzSeriennummernDetailsMA (Mandant, RueckmeldungID, Artikelnummer, AuspraegungID, Seriennummer, KeyValue, BelID, Datum, Menge) select distinct r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, CONVERT(varchar(max), r.Artikelnummer + '::' + convert(varchar(10), r.AuspraegungID) + '::' + rs.Seriennummer) AS KeyValue" +
                $", r.BelID, MIN(r.DatumZeitStart) AS Datum, SUM(1 * {factor}) AS Menge" +
                " from ELBELORPpsRueckmeldungen r inner join ELBELORPpsRueckmeldungenSerienNr rs on rs.Mandant = r.Mandant and rs.RueckmeldungID = r.RueckmeldungID where r.Typ in @RueckmeldungTyp and r.Mandant = @Mandant and r.Menge != 0 " + (belIds.Count > 0 ? " and r.BelID in @BelIds" : "");
            // With PpsRmTypFertigmeldung among the types, the condition is the reverse of the FM
            // version: a row is kept only when a Verschnitt with the same serial exists in the
            // same BelID. Rebuild passes only Material or Verschnitt here.
            if (rueckmeldungTyp.Contains(WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypFertigmeldung))
            {
                sql +=
                    $@" and exists (select 1 from ELBELORPpsRueckmeldungen rSub
                    inner join ELBELORPpsRueckmeldungenSerienNr rsSub on rsSub.Mandant = rSub.Mandant and rsSub.RueckmeldungID = rSub.RueckmeldungID
                    where rSub.Mandant = r.Mandant AND rSub.BelID = r.BelID AND rSub.Artikelnummer = r.Artikelnummer AND rSub.AuspraegungID = r.AuspraegungID
                     and rsSub.Seriennummer = rs.Seriennummer AND rSub.Typ = {(short)PpsRmTyp.Verschnitt}
    )";
            }
            // Leaves out rows that MA already has for the same feedback and serial, so the insert
            // can run again without duplicating them.
            sql +=
                    $@" and not exists (select 1 from abaWareneinsatzSeriennummernDetailsMA w where w.Mandant = r.Mandant and w.Artikelnummer = r.Artikelnummer and w.AuspraegungID = r.AuspraegungID
                    and w.Seriennummer = rs.Seriennummer and w.RueckmeldungID = r.RueckmeldungID) group by r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rs.Seriennummer, r.BelID";

            conn.Execute(sql, new { Mandant = manId, RueckmeldungTyp = rueckmeldungTyp, BelIds = belIds }, trans);
        }

        /// <summary>
        /// Table entsprechend dem WareneinsatzSeriennummerPpsRueckmeldungTyp auswählen
        /// </summary>
        private static string GetTable(WareneinsatzSeriennummerPpsRueckmeldungTyp[] rueckmeldungTyp)
        {
            // Only PpsRmTypMaterial selects the MA table; Fertigmeldung, Verschnitt and any other
            // value select FM.
            if (rueckmeldungTyp.Contains(WareneinsatzSeriennummerPpsRueckmeldungTyp.PpsRmTypMaterial))
                return TableMA;
            else
                return TableFM;
        }
    }
}
