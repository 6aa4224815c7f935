/*
 * Maintains two derived tables of charge quantities per PPS feedback,
 * abaWareneinsatzChargenDetailsFM and abaWareneinsatzChargenDetailsMA, with GetTable choosing
 * between them by feedback type. Get, Save and Delete work on single rows or sets of rows. Rebuild
 * recomputes both tables for a set of BelIDs from ELBELORPpsRueckmeldungen joined with
 * ELBELORPpsRueckmeldungenChargen. It deletes first, then inserts Fertigmeldung rows into FM,
 * Material rows into MA, and Verschnitt rows into either FM or MA (negated). The choice for
 * Verschnitt depends on whether Material feedback exists for the same charge. All statements run
 * on the caller's connection and transaction.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    public static class WareneinsatzChargenDetailsPpsData
    {
        private const string TableFM = "abaWareneinsatzChargenDetailsFM";
        private const string TableMA = "abaWareneinsatzChargenDetailsMA";

        public static IEnumerable<WareneinsatzChargenDetailsPpsItem> Get(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzChargePpsRueckmeldungTyp rueckmeldungTyp, HashSet<int> belIds, string keyValue)
        {
            // Both Verschnitt and Fertigmeldung resolve to the FM table here.
            var sql = $"select * from {GetTable(new[] { rueckmeldungTyp })} with (readuncommitted) where Mandant = @Mandant and BelID in @BelIds";

            // A blank keyValue drops the KeyValue filter and returns every row of the listed
            // BelIDs.
            if (!string.IsNullOrWhiteSpace(keyValue))
                sql += " and KeyValue = @keyValue";

            // The set is turned into an array so Dapper expands @BelIds into an IN list.
            var query = conn.Query<WareneinsatzChargenDetailsPpsItem>(sql, new { mandant = manId, keyValue, belIds = belIds.ToArray() }, trans);

            return query;
        }

        public static WareneinsatzChargenDetailsPpsItem Get(IDbConnection conn, IDbTransaction trans, short manId, WareneinsatzChargePpsRueckmeldungTyp rueckmeldungTyp, HashSet<int> belIds, string keyValue, int rueckmeldungId)
        {
            var r = Get(conn, trans, manId, rueckmeldungTyp, belIds, keyValue);

            // Loads all matching rows and picks one by RueckmeldungID in memory. Returns null when
            // none matches.
            return r.FirstOrDefault(c => c.RueckmeldungID == rueckmeldungId);
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, WareneinsatzChargenDetailsPpsItem item, WareneinsatzChargePpsRueckmeldungTyp rueckmeldungTyp)
        {
            // The upsert key allows one row per Mandant, RueckmeldungID and KeyValue. The item's
            // properties supply the parameters.
            const string where = "Mandant = @Mandant and RueckmeldungID = @RueckmeldungID and KeyValue = @KeyValue";
            var q = SqlBuilder.GetSqlUpsertString<WareneinsatzChargenDetailsPpsItem>(conn, trans, GetTable(new[] { rueckmeldungTyp }), where);

            conn.Execute(q, item, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, HashSet<int> rueckmeldungIds, WareneinsatzChargePpsRueckmeldungTyp rueckmeldungTyp)
        {
            var sql = $"delete {GetTable(new[] { rueckmeldungTyp })} where Mandant = @Mandant";

            // An empty set adds no filter. If both belIds and rueckmeldungIds are empty, every row
            // of the mandant in that table is deleted.
            if (belIds.Count > 0)
                sql += "  and BelID in @BelIds";

            if (rueckmeldungIds.Count > 0)
                sql += " and RueckmeldungID in @RueckmeldungIds";

            conn.Execute(sql, new { mandant = manId, belIds = belIds.ToArray(), rueckmeldungIds = rueckmeldungIds.ToArray() }, trans);
        }

        public static void Rebuild(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds)
        {
            // Both tables are cleared first so the not exists guards below do not skip rows that
            // are being recomputed. With empty belIds, the whole mandant is cleared and then
            // rebuilt, since the inserts also drop their BelID filter.
            Delete(conn, trans, manId, belIds, new HashSet<int>(), WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung);
            Delete(conn, trans, manId, belIds, new HashSet<int>(), WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial);

            WareneinsatzPpsRueckmeldungItemsRebuildFertigmeldung(conn, trans, manId, belIds, new[] { WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypFertigmeldung });
            // Runs after the Fertigmeldung pass and adds Verschnitt to FM only for charges without
            // Material feedback.
            WareneinsatzPpsRueckmeldungItemsRebuildFertigmeldung(conn, trans, manId, belIds, new[] { WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypVerschnitt });
            WareneinsatzPpsRueckmeldungItemsRebuildMaterial(conn, trans, manId, belIds, new[] { WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial }, 1);
            // A factor of -1 stores Verschnitt quantities negated in MA, so a charge quantity of 5
            // becomes -5.
            WareneinsatzPpsRueckmeldungItemsRebuildMaterial(conn, trans, manId, belIds, new[] { WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypVerschnitt }, -1);
        }

        public static void WareneinsatzPpsRueckmeldungItemsRebuildFertigmeldung(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, WareneinsatzChargePpsRueckmeldungTyp[] rueckmeldungTyp)

        {
            var rueckTyp2 = WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypVerschnitt;

            // Rows are grouped by feedback, article, AuspraegungID, charge and BelID. Menge is the
            // sum of the charge quantities and Datum is the earliest start. KeyValue for article
            // A1, AuspraegungID 3 and charge C7 is 'A1::3::C7'. Feedback with Menge 0 is skipped,
            // and the BelID filter is added only when belIds is not empty.
            var q = $@"insert into {TableFM} (Mandant, RueckmeldungID, Artikelnummer, AuspraegungID, Charge, KeyValue, BelID, Datum, Menge)
select distinct r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rc.Charge
, CONVERT(varchar(max), r.Artikelnummer + '::' + convert(varchar(10), r.AuspraegungID) + '::' + rc.Charge) AS KeyValue
, r.BelID
, MIN(r.DatumZeitStart) AS Datum
, SUM(rc.Menge) AS Menge
from ELBELORPpsRueckmeldungen r
inner join ELBELORPpsRueckmeldungenChargen rc on rc.Mandant = r.Mandant and rc.RueckmeldungID = r.RueckmeldungID
where r.Typ in @RueckmeldungTyp and r.Mandant = @Mandant and r.Menge != 0 {( belIds.Count > 0 ? " and r.BelID in @BelIds" : "")}";

            // For Verschnitt, charges that also have Material feedback on the same BelID, article
            // and AuspraegungID are left out here and handled by the MA rebuild instead.
            if (rueckmeldungTyp.Contains(rueckTyp2))
            {
                q += $@" and not exists (select 1 from ELBELORPpsRueckmeldungen rSub
                    inner join ELBELORPpsRueckmeldungenChargen rcSub on rcSub.Mandant = rSub.Mandant and rcSub.RueckmeldungID = rSub.RueckmeldungID
                    where rSub.Mandant = r.Mandant AND rSub.BelID = r.BelID AND rSub.Artikelnummer = r.Artikelnummer AND rSub.AuspraegungID = r.AuspraegungID{$" and rcSub.Charge = rc.Charge AND rSub.Typ = {(short)WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial}"}
    )";
            }

            // Skips keys already present in FM, so repeated calls do not insert the same row
            // twice.
            q += $@" and not exists (select 1 from {TableFM} w where w.Mandant = r.Mandant and w.Artikelnummer = r.Artikelnummer and w.AuspraegungID = r.AuspraegungID
                    and w.Charge = rc.Charge and w.RueckmeldungID = r.RueckmeldungID) 
group by r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rc.Charge, r.BelID";

            conn.Execute(q, new { mandant = manId, rueckmeldungTyp, belIds = belIds.ToArray() }, trans);

        }

        /// <summary>
        /// Mirrors the Fertigmeldung rebuild but writes to MA and multiplies each charge quantity
        /// by factor, which is placed into the SQL as a literal.
        /// </summary>
        public static void WareneinsatzPpsRueckmeldungItemsRebuildMaterial(IDbConnection conn, IDbTransaction trans, short manId, HashSet<int> belIds, WareneinsatzChargePpsRueckmeldungTyp[] rueckmeldungTyp, short factor)

        {
            var rueckTyp2 = WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypVerschnitt;

            var q = $@"insert into {TableMA} (Mandant, RueckmeldungID, Artikelnummer, AuspraegungID, Charge, KeyValue, BelID, Datum, Menge) select distinct r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rc.Charge
, CONVERT(varchar(max), r.Artikelnummer + '::' + convert(varchar(10), r.AuspraegungID) + '::' + rc.Charge) AS KeyValue
, r.BelID, MIN(r.DatumZeitStart) AS Datum, SUM(rc.Menge * {factor}) AS Menge from ELBELORPpsRueckmeldungen r inner join ELBELORPpsRueckmeldungenChargen rc 
on rc.Mandant = r.Mandant and rc.RueckmeldungID = r.RueckmeldungID 
where r.Typ in @RueckmeldungTyp and r.Mandant = @Mandant and r.Menge != 0 {( belIds.Count > 0 ? " and r.BelID in @BelIds" : "")}";


            if (rueckmeldungTyp.Contains(rueckTyp2))
            {
                // This is the opposite of the FM condition: Verschnitt charges are taken here only
                // when Material feedback exists. A given Verschnitt charge therefore lands in one
                // table, not both.
                q += $@" and exists (select 1 from ELBELORPpsRueckmeldungen rSub
                    inner join ELBELORPpsRueckmeldungenChargen rcSub on rcSub.Mandant = rSub.Mandant and rcSub.RueckmeldungID = rSub.RueckmeldungID
                    where rSub.Mandant = r.Mandant AND rSub.BelID = r.BelID AND rSub.Artikelnummer = r.Artikelnummer AND rSub.AuspraegungID = r.AuspraegungID{$" and rcSub.Charge = rc.Charge AND rSub.Typ = {(short)WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial}"}
    )";
            }

            // Same duplicate guard as the FM rebuild, checked against MA.
            q += $@" and not exists (select 1 from {TableMA} w where w.Mandant = r.Mandant and w.Artikelnummer = r.Artikelnummer and w.AuspraegungID = r.AuspraegungID
                    and w.Charge = rc.Charge and w.RueckmeldungID = r.RueckmeldungID) 
group by r.Mandant, r.RueckmeldungID, r.Artikelnummer, r.AuspraegungID, rc.Charge, r.BelID";

            conn.Execute(q, new { mandant = manId, rueckmeldungTyp, belIds = belIds.ToArray() }, trans);

        }


        /// <summary>
        /// Any array containing Material maps to MA, and everything else maps to FM. Get, Save and
        /// Delete called with Verschnitt therefore address FM.
        /// </summary>
        private static string GetTable(WareneinsatzChargePpsRueckmeldungTyp[] rueckmeldungTyp)
        {
            return rueckmeldungTyp.Contains(WareneinsatzChargePpsRueckmeldungTyp.PpsRmTypMaterial) ? TableMA : TableFM;
        }

    }
}
