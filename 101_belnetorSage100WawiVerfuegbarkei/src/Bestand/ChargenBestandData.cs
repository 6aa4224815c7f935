/*
 * Computes how much of a batch-managed article can be delivered, and splits a requested quantity
 * across its batches. GetAvailableBestand first reads per-batch stock, then subtracts per-batch
 * reservations, then takes quantity from the resulting batch list up to the requested amount.
 * Stock reading first checks whether ELBELORChargen has the abaFreigabeStatus column; if it does,
 * a dynamically built SQL query filters by batch status and, when enabled, by analysis values. If
 * it does not, LagerbestandData takes over. Both queries run on the client's main connection and
 * transaction and are mapped into a one-position collection by ChargenToChargeItemCollection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Engine;
using System.Data;
using System.Collections.ObjectModel;
using Renlarex.OfficeLine.Shared;
using System.Globalization;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using belnetor.Shared;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Lager;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    /// <summary>
    /// Bestimmt die verfügbare Bestandsmenge von Artikeln mit Chargenverwaltung.
    /// </summary>
    public static class ChargenBestandData
    {

        /// <summary>
        /// Gibt den verfügbaren Bestand unter Berücksichtigung des Chargen-Status sowie Reservierungen zurück.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikel"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="kunde"></param>
        /// <param name="lagerStandort">Lagerstandort, wenn nicht angegeben werden alle Lager berücksichtigt</param>
        /// <returns>Bestandsmengen mit Chargeninformationen für den Artikel</returns>

        public static MengePositionItemCollection GetAvailableBestand(Mandant man, ArtikelItem artikel, int auspraegungId, string kunde, string[] lagerStandort, decimal maxPossibleMenge)
        {
            // Alle Chargenvorhandensmengen holen
            MengePositionItemCollection cBestand = GetChargeBestand(man, artikel, auspraegungId, kunde, lagerStandort);
            // Alle Chargenreservierungen holen
            MengePositionItemCollection cReservierung = GetReservierungBestand(man, artikel, auspraegungId, lagerStandort);

            // Reservierungen in den Bestand ziehen
            if (cReservierung != null)
            {
                // Runs only when the reservation table exists; a null collection means no
                // reservations are taken into account.
                cBestand.Substruct(cReservierung);
            }

            // The clone supplies the first position's other properties; it then gets the requested
            // quantity as MengeBasis and an empty batch list that the loop below fills.
            MengePositionItem mengePositionItem = cBestand[0].Clone();
            mengePositionItem.MengeBasis = maxPossibleMenge;
            mengePositionItem.Chargen = new ChargePositionItemCollection();
          
            //von "hinten" durchlaufen
            decimal rest = maxPossibleMenge;
            // On the SQL path, batches arrive ordered by Verfallsdatum ascending, so walking from
            // the end takes batches with the latest expiry date first.
            for (int i = cBestand[0].Chargen.Count - 1; i >= 0; i--)
            {
                // A batch whose quantity has gone to zero or below after reservations is skipped,
                // so it neither enters the split nor changes the remaining amount.
                var c = cBestand[0].Chargen[i];
                if (c.Menge <= 0)
                    continue;
                ChargePositionItem item = new ChargePositionItem
                    {
                        Charge = c.Charge,
                        Menge = c.Menge
                    };
                // Caps the batch at what is still needed. Example: request 10, batches in expiry
                // order A=4, B=0, C=7. C gives 7 (rest 3), B is skipped, and A is capped to 3
                // (rest 0), so the split is C=7, A=3.
                if (c.Menge >= rest)
                    item.Menge = rest;

                mengePositionItem.Chargen.Add(item);
                // If all batches together hold less than the request, rest stays positive after
                // the loop; the split then covers only what they hold while MengeBasis keeps the
                // requested value.
                rest = rest - item.Menge;
                if (rest <= 0)
                    break;
            }

            // cBestand still holds the full batch list after reservations; the split position is
            // passed to Pull separately.
            return cBestand.Pull(mengePositionItem);
        }

        /// <summary>
        /// Builds extra AND EXISTS conditions for the batch query, one per customer-specific
        /// analysis characteristic of this article and variant. Each condition requires a recorded
        /// batch analysis value inside the customer's tolerance. It returns null when ELBELORChargen
        /// has no abaFreigabeStatus column, and an empty string when no complete characteristic
        /// exists. The text refers to the ELBELORChargen alias, so it only works inside a query that
        /// joins that table.
        /// </summary>
        public static string ChargenKundenAnalysenSelectClause(IDbConnection conn, IDbTransaction trans, short manId, ArtikelItem artikelItem, int auspraegungId, string kunde)
        {
            // Null signals that the status column is missing; on the only shown caller this check
            // has already passed.
            if (!DataSchemaHelper.ColumnExists(conn, trans, "ELBELORChargen", "abaFreigabeStatus"))
                return null;

            string sqlMerkmale = @"SELECT abaArtikelAnalysenMerkmaleKto.MerkmalID";
            sqlMerkmale += @", abaArtikelAnalysenMerkmaleKto.ToleranzAbsolutMin";
            sqlMerkmale += @", abaArtikelAnalysenMerkmaleKto.ToleranzAbsolutMax";
            sqlMerkmale += @", abaAnalysenMerkmale.Type";
            sqlMerkmale += @" FROM abaArtikelAnalysenMerkmaleKto WITH (ReadUnCommitted)";
            sqlMerkmale += @"  INNER JOIN abaAnalysenMerkmale WITH (ReadUnCommitted)";
            sqlMerkmale += @"   ON abaAnalysenMerkmale.Mandant = abaArtikelAnalysenMerkmaleKto.Mandant";
            sqlMerkmale += @"   AND abaAnalysenMerkmale.MerkmalID = abaArtikelAnalysenMerkmaleKto.MerkmalID";
            sqlMerkmale += @" WHERE abaArtikelAnalysenMerkmaleKto.Mandant = @manId";
            sqlMerkmale += @"  AND abaArtikelAnalysenMerkmaleKto.Kto = @kunde";
            // The article number is embedded as a literal via ToSqlString, while client, customer
            // and variant are bound as parameters.
            sqlMerkmale += @"  AND abaArtikelAnalysenMerkmaleKto.Artikelnummer = " + artikelItem.Artikelnummer.ToSqlString();
            sqlMerkmale += @"  AND abaArtikelAnalysenMerkmaleKto.AuspraegungID = @auspraegungId";
            sqlMerkmale += @" ORDER BY abaArtikelAnalysenMerkmaleKto.MerkmalID";

            // A null customer is bound as an empty string, so the query then finds only
            // characteristics stored with an empty account.
            var analyseMerkmale = conn.QueryWithUserFields<AnalyseMerkmal>(sqlMerkmale, new { manId, kunde = kunde ?? "", auspraegungId }, transaction: trans).ToList();

            var sqlMerkmalWhereClause = "";
            try
            {
                // A characteristic lacking either bound or its Type produces no condition at all,
                // so an incomplete setup never restricts the batches.
                foreach (var analyseMerkmal in analyseMerkmale.Where(a => a.ToleranzAbsolutMin != null && a.ToleranzAbsolutMax != null && a.Type != null))
                {
                    // Each characteristic gets its own EXISTS, so a batch must satisfy every
                    // characteristic. The bounds inside one EXISTS apply to the same analysis row.
                    // Example: characteristic 7, type 1, bounds 2 and 5 requires one row with
                    // MerkmalID 7 and IstwertNum between 2 and 5.
                    sqlMerkmalWhereClause += @"  AND EXISTS (";
                    sqlMerkmalWhereClause += @"  SELECT 1 FROM dalnoViaAnalysen AS t1 WITH (ReadUnCommitted)";
                    sqlMerkmalWhereClause += @"  WHERE ELBELORChargen.Mandant = t1.Mandant";
                    sqlMerkmalWhereClause += @"   AND ELBELORChargen.Artikel = t1.Artikelnummer";
                    sqlMerkmalWhereClause += @"   AND ELBELORChargen.AuspraegungId = t1.AuspraegungId";
                    sqlMerkmalWhereClause += @"   AND ELBELORChargen.Charge = t1.Charge";

                    // Type chooses the compared column: 1 and 5 use IstwertNum, 8 uses
                    // IstwertDate, and 10 uses IstwertText. Any other type leaves the EXISTS with
                    // only the key match, which then just requires some analysis row for the
                    // batch.
                    switch (analyseMerkmal.Type)
                    {
                        case 1: // Integer
                        case 5:
                            {
                                if (analyseMerkmal.ToleranzAbsolutMin != null)
                                    sqlMerkmalWhereClause += $"  AND ((t1.MerkmalID = {analyseMerkmal.MerkmalId}) AND (t1.IstwertNum >= {analyseMerkmal.ToleranzAbsolutMin.ToDecimal().ToString(CultureInfo.InvariantCulture)}))";
                                if (analyseMerkmal.ToleranzAbsolutMax != null)
                                    sqlMerkmalWhereClause += $"  AND ((t1.MerkmalID = {analyseMerkmal.MerkmalId}) AND (t1.IstwertNum <= {analyseMerkmal.ToleranzAbsolutMax.ToDecimal().ToString(CultureInfo.InvariantCulture)}))";
                                break;
                            }
                        case 8:
                            {
                                if (analyseMerkmal.ToleranzAbsolutMin != null)
                                    sqlMerkmalWhereClause += $"  AND ((t1.MerkmalID = {analyseMerkmal.MerkmalId}) AND (t1.IstwertDate >= '{analyseMerkmal.ToleranzAbsolutMin.ToDateTime().ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)}'))";
                                if (analyseMerkmal.ToleranzAbsolutMax != null)
                                    sqlMerkmalWhereClause += $"  AND ((t1.MerkmalID = {analyseMerkmal.MerkmalId}) AND (t1.IstwertDate <= '{analyseMerkmal.ToleranzAbsolutMax.ToDateTime().ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)}'))";
                                break;
                            }
                        case 10:
                            {
                                if (analyseMerkmal.ToleranzAbsolutMin != null)
                                    sqlMerkmalWhereClause += $"  AND ((t1.MerkmalID = {analyseMerkmal.MerkmalId}) AND (t1.IstwertText >= {Convert.ToString(analyseMerkmal.ToleranzAbsolutMin).ToSqlString()}))";
                                if (analyseMerkmal.ToleranzAbsolutMax != null)
                                    sqlMerkmalWhereClause += $"  AND ((t1.MerkmalID = {analyseMerkmal.MerkmalId}) AND (t1.IstwertText <= {Convert.ToString(analyseMerkmal.ToleranzAbsolutMax).ToSqlString()}))";
                                break;
                            }
                    }
                    sqlMerkmalWhereClause += @")";
                }
            }
            catch (Exception e)
            {
                // Logs the error and rethrows with throw;, which keeps the original stack trace
                // for the caller.
                TraceLog.LogException(e);
                throw;
            }

            return sqlMerkmalWhereClause;
        }


        /// <summary>
        /// Gibt die Chargenvorhandensmenge des übergebenen Artikels zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikel"></param>
        /// <returns>Chargenvorhandensmenge des übergebenen Artikels</returns>
        private static MengePositionItemCollection GetChargeBestand(Mandant man, ArtikelItem artikel, int auspraegungId, string kunde, string[] lagerstandort = null)
        {
            // With the status column present, the batch-aware query below is used; otherwise
            // LagerbestandData supplies the stock.
            if (DataSchemaHelper.ColumnExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "ELBELORChargen", "abaFreigabeStatus"))
            {
                string sql = "SET DATEFORMAT dmy; ";
                // Stock is summed per batch and expiry date across all storage bins. Missing batch
                // numbers become an empty string and missing quantities become 0.
                sql += "Select isnull(lbc.Charge, '') Charge, ELBELORChargen.Verfallsdatum, sum(isnull(lbc.Menge, 0)) Menge";
                sql += @" From ELBELORLagerorte lo with (readuncommitted)";
                sql += @" inner Join ELBELORLagerplatzbestaende lb with (readuncommitted)";
                sql += @"    on lo.Mandant = lb.Mandant";
                sql += @"	and lo.Lagerkennung = lb.Lagerkennung";
                sql += @" inner Join ELBELORLagerplatzbestaendeChargen lbc with (readuncommitted)";
                sql += @"    on lb.Mandant = lbc.Mandant";
                sql += @"	and lb.BestandsID = lbc.BestandsID";
                sql += @" inner Join ELBELORChargen ";
                sql += @"    On lb.Mandant = ELBELORChargen.Mandant ";
                sql += @"	And lb.Artikelnummer = ELBELORChargen.Artikel";
                sql += @"	And lb.AuspraegungId = ELBELORChargen.AuspraegungId";
                sql += @"    And lbc.Charge = ELBELORChargen.Charge";

                // The client property selects which batch release statuses count, with 0 as the
                // default. A batch without a status is treated as status 2. A value matched by no
                // case adds no status condition.
                var status = (Enums.AnzeigeFreigabeStatusCharge)MandantPropertyManager.GetShortValue(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, Constants.ManPropVerfuegbarkeit.BeruecksichtigungChargenStatusVerkauf, (short)0);
                switch (status)
                {
                    case Enums.AnzeigeFreigabeStatusCharge.AlleChargen:
                        sql += @"  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (1, 2, 3, 4)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.Freigegeben:
                        sql += @"  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (3)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.FreigegebenUndUngeprueft:
                        sql += @"  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (2, 3)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.FreigegebenUndSonderfreigabe:
                        sql += @"  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (3, 4)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.FreigegebenUndSonderfreigabeUndUngeprueft:
                        sql += @"  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (2, 3, 4)";
                        break;
                }

                // The property number here is the same value as
                // Constants.ManPropVerfuegbarkeit.CheckKontoAnalysemerkmaleBeiErmittlungBestandVerkauf;
                // the default is false.
                if (MandantPropertyManager.GetBoolValue(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, 250204124, false))
                {
                    // Excludes a batch if any of its analysis rows has a value outside that row's
                    // own tolerance. Rows with a null IstWert or null bounds never exclude.
                    sql += @"  AND NOT EXISTS (SELECT 1 FROM dalnoViaAnalysen AS t1 WITH (ReadUnCommitted)";
                    sql += @"                  WHERE ELBELORChargen.Mandant = t1.Mandant";
                    sql += @"                   AND ELBELORChargen.Artikel = t1.Artikelnummer";
                    sql += @"	And ELBELORChargen.AuspraegungId = t1.AuspraegungId";
                    sql += @"                   AND ELBELORChargen.Charge = t1.Charge";
                    sql += @"                   AND t1.IstWert IS NOT NULL";
                    sql += @"                   AND ((t1.ToleranzAbsolutMin IS NOT NULL) AND (t1.IstWert < t1.ToleranzAbsolutMin)";
                    sql += @"                   OR (t1.ToleranzAbsolutMax IS NOT NULL) AND (t1.IstWert > t1.ToleranzAbsolutMax))";
                    sql += @"                 )";

                    // Appended before the where clause, these conditions become part of the inner
                    // join to ELBELORChargen, so a batch that fails them drops out like a filtered
                    // row.
                    sql += ChargenKundenAnalysenSelectClause(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), (short)man.Id, artikel, auspraegungId, kunde);
                }

                sql += @" where lo.Mandant = @Mandant";
                // Only storage locations flagged -1 for availability and not marked as blocked
                // storage contribute stock.
                sql += @"  AND ISNULL(lo.USER_BeruecksichtigungInVerfuegbarkeit, 0) = -1";
                sql += @"  AND ISNULL(lo.IstSperrlager, 0) = 0";
                // A null site array means every site; otherwise only the given sites' locations
                // count.
                if (lagerstandort != null)
                    sql += @" and lo.USER_Standort IN @lagerstandort";
                sql += @" and lb.Artikelnummer = " + artikel.Artikelnummer.ToSqlString() + " ";
                sql += @" and lb.AuspraegungID = @auspraegungID ";
                sql += @" group by lb.Artikelnummer, lb.AuspraegungID, lbc.Charge, ELBELORChargen.Verfallsdatum";
                // This ascending expiry order is what the reverse loop in GetAvailableBestand
                // relies on.
                sql += @" order by ELBELORChargen.Verfallsdatum";

                // The customer is not a query parameter here; it affects the result only through
                // the analysis clause.
                List<ChargenEintrag> chargen = man.MainDevice.RealConnection().QueryWithUserFields<ChargenEintrag>(sql, new { Mandant = man.Id, auspraegungId, lagerstandort }, transaction: man.MainDevice.RealTransaction()).ToList();

                return ChargenToChargeItemCollection(chargen);
            }

            return LagerbestandData.GetChargeBestand(man, artikel, auspraegungId, null, null, lagerstandort, true);
        }

        /// <summary>
        /// Gibt die Reservierungen des übergebenen Artikels zurück.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikel"></param>
        /// <returns>Reservierungen des übergebenen Artikels</returns>
        private static MengePositionItemCollection GetReservierungBestand(Mandant man, ArtikelItem artikel, int auspraegungId, string[] lagerstandort = null)
        {
            // Returning null makes GetAvailableBestand skip the subtraction step.
            if (!DataSchemaHelper.ColumnExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "abaReservierungen", "Mandant"))
                return null;  // abaReservierungen is not yet properly created yet

            // Each reservation is weighted by its ReservierungWirkung. Example: MengeBasis 5 with
            // ReservierungWirkung -1 contributes -5 to its batch, so the sign of the factor
            // decides the direction.
            string sql = "Select r.Charge, sum(isnull(r.MengeBasis, 0) * r.ReservierungWirkung) Menge";
            sql += @" From ELBELORLagerorte lo with (readuncommitted)";
            // Storage bins link reservations to locations, so the site filter can apply. Here,
            // locations are filtered only by client and site, not by the availability and
            // blocked-storage flags the stock query uses.
            sql += @"  inner Join ELBELORLagerplaetze lp with (readuncommitted)";
            sql += @"    On lo.Mandant = lp.Mandant";
            sql += @"	And lo.Lagerkennung = lp.Lagerkennung";
            sql += @"  inner Join abaReservierungen r with (readuncommitted)";
            sql += @"    On lp.Mandant = r.Mandant";
            sql += @"	And lp.PlatzID = r.PlatzID";
            sql += @" where lo.Mandant = @Mandant";
            // Rows with a factor of 0 would add nothing and are left out of the sum.
            sql += @" and ReservierungWirkung!= 0";
            if (lagerstandort != null)
                sql += @" and lo.USER_Standort IN @lagerstandort ";
            sql += @" and r.Artikelnummer = " + artikel.Artikelnummer.ToSqlString() + " ";
            sql += @" and r.AuspraegungID = @auspraegungID ";
            sql += @" group by r.Charge";

            List<ChargenEintrag> chargen = man.MainDevice.RealConnection().QueryWithUserFields<ChargenEintrag>(sql, new { Mandant = man.Id, auspraegungId, lagerstandort }, transaction: man.MainDevice.RealTransaction()).ToList();

            return ChargenToChargeItemCollection(chargen);
        }

        /// <summary>
        /// Converts a List of ChargenEintrag to a MengePosition Collection
        /// </summary>
        /// <param name="chargen"></param>
        /// <returns></returns>
        private static MengePositionItemCollection ChargenToChargeItemCollection(List<ChargenEintrag> chargen)
        {
            // The result always holds exactly one position, with LagerPlatzId 0, which is why
            // callers can index [0]. An empty list gives that position an empty batch list and
            // MengeBasis 0.
            MengePositionItemCollection mengen = new MengePositionItemCollection();
            mengen.Add(
                new MengePositionItem()
                {
                    LagerPlatzId = Convert.ToInt32(0),
                    Chargen = new ChargePositionItemCollection(),
                    MengeBasis = 0m
                }
            );
            chargen.ForEach(c => mengen[0].Chargen.Add(new ChargePositionItem { Charge = c.Charge, Menge = c.Menge }));
            // MengeBasis is the sum of the batch quantities, so negative reservation sums lower
            // it.
            mengen[0].MengeBasis = mengen[0].Chargen.Sum(c => c.Menge);
            return mengen;

        }
    }
}
