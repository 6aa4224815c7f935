/*
 * Builds cost lines for one production order from its production reports and computes batch
 * quantities from production and goods receipt data. Get runs a grouped query that yields one row
 * per report type, supplier, article, variant and batch. InitAfterRead then moves the aggregated
 * amounts into the cost field that matches the report type, taking stored batch costs from the
 * passed cache for completion rows and for material rows that carry a batch. The two quantity
 * methods sum batch quantities for a list of keys of the form Artikel::AuspraegungID::Charge,
 * optionally only up to a date.
 */
#region Using
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.LagerEngine.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Logic;
using Renlarex.Core.Tools;
#endregion

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
    public static class RmKostenData
    {
        #region Constants / Static Members

        /// <summary>
        /// Built once before the class is first used; Clause is a constant, so its declaration
        /// order does not matter for this initializer.
        /// </summary>
        static readonly string SelectStatement = GetSelectString();

        private const string Clause = "ELBELORPpsRueckmeldungen.Mandant = @Mandant AND ELBELORPpsRueckmeldungen.BelId = @BelId";

        #endregion

        /// <summary>
        /// Holt die Daten aus der Rückmeldung
        /// </summary>
        /// <param name="man"> Devices</param>
        /// <param name="belId">Fertigungsauftrag</param>
        public static IList<RmKosten> Get(Mandant man, int belId, ChargeKostenCachedProvider chargeKostenCache)
        {
            try
            {
                var strSQL = SelectStatement; 

                var param = new
                {
                    Mandant = man.Id,
                    BelId = belId,
                };

                List<RmKosten> result = GenericDeviceDapper.Query<RmKosten>(man.MainDevice, strSQL, param).ToList();

                // The client property read here names the supplier whose cost reports also count
                // as cost difference; it is read once per call and compared with each row's
                // Lieferant.
                string diffKostenLieferant =  ConversionHelper.ToString(man.PropertyManager.GetValue(250201049));
                result.ForEach(p => InitAfterRead(p, chargeKostenCache, diffKostenLieferant));
                return result;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        private static string GetSelectString()
        {
            // Hours come from the seconds between start and end, e.g. 5400 seconds gives 1.5.
            // Quantity uses the batch row's quantity and falls back to MengeGut for reports
            // without batch rows. Labour and workplace totals add operating and setup costs.
            string sql = "SELECT ELBELORPpsRueckmeldungen.Mandant, ELBELORPpsRueckmeldungen.Typ AS RueckmeldungTyp" +
                ", ELBELORPpsRueckmeldungen.BelID AS BelId, ELBELORPpsRueckmeldungen.Lieferant, ELBELORPpsRueckmeldungen.Artikelnummer" +
                ", ELBELORPpsRueckmeldungen.AuspraegungID AS AuspraegungId, ELBELORPpsRueckmeldungenChargen.Charge" +
                ", MIN(ELBELORPpsRueckmeldungen.DatumZeitStart) AS MinDatumStart" +
                ", SUM(CONVERT(money, (DATEDIFF(SECOND, ELBELORPpsRueckmeldungen.DatumZeitStart, ELBELORPpsRueckmeldungen.DatumZeitEnde) / 60.00) / 60.00)) AS AnzahlStunden" +
                ", SUM(ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.MengeGut)) AS Menge" 
                + ", SUM(ELBELORPpsRueckmeldungen.IstLokostenBetriebGes) + SUM(ELBELORPpsRueckmeldungen.IstLokostenRuestenGes) AS IstLokostenBetriebGes" +
                ", SUM(ELBELORPpsRueckmeldungen.IstApkostenBetriebGes) + SUM(ELBELORPpsRueckmeldungen.IstApkostenRuestenGes) AS IstApkostenBetriebGes" +
                ", AVG(IstEinzelpreis) AS Preis";

            // Share of the grouped good quantity that falls on this batch, e.g. batch quantity 40
            // against MengeGut 100 gives 0.4; when either sum is 0, the factor is 1.
            sql += ", (CASE WHEN ((SUM(ISNULL(ELBELORPpsRueckmeldungen.MengeGut, 0)) <> 0) AND (SUM(ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, 0)) <> 0)) " +
                    " THEN((SUM(ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.MengeGut)) / SUM(ELBELORPpsRueckmeldungen.MengeGut))) " +
                    " ELSE 1 " +
                    " END) AS MengeFaktorCharge";

            // Type 3 rows take the stored total price; all others multiply unit price by quantity,
            // with the price negated for type 7, e.g. price 2 and quantity 10 of type 7 give -20.
            sql += ", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 3 THEN SUM(ELBELORPpsRueckmeldungen.IstGesamtpreis) ELSE " +
                    " SUM((ELBELORPpsRueckmeldungen.IstEinzelpreis * CASE WHEN ELBELORPpsRueckmeldungen.Typ = 7 THEN -1 ELSE 1 END) * (ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.MengeGut))) " +
                    " END " +
                    " AS IstGesamtpreis";

            // The LEFT JOIN keeps reports without batch rows; those are grouped under a NULL
            // Charge.
            sql += " FROM ELBELORPpsRueckmeldungen WITH (ReadUnCommitted) " +
                    " LEFT JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUnCommitted) " +
                    "  ON ELBELORPpsRueckmeldungenChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant " +
                    "  AND ELBELORPpsRueckmeldungenChargen.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID " +
                    "  AND ELBELORPpsRueckmeldungenChargen.BatchID = ELBELORPpsRueckmeldungen.BatchID";
            

            sql += " WHERE " + Clause;
            // Typ is grouped, which lets the CASE on Typ sit outside the aggregates.
            sql += " GROUP BY ELBELORPpsRueckmeldungen.Mandant, ELBELORPpsRueckmeldungen.Typ, ELBELORPpsRueckmeldungen.BelID, ELBELORPpsRueckmeldungen.Lieferant, ELBELORPpsRueckmeldungen.Artikelnummer, ELBELORPpsRueckmeldungen.AuspraegungID, ELBELORPpsRueckmeldungenChargen.Charge";
            sql += " ORDER BY ELBELORPpsRueckmeldungen.Typ, ELBELORPpsRueckmeldungen.BelID, ELBELORPpsRueckmeldungen.Artikelnummer, ELBELORPpsRueckmeldungen.AuspraegungID, ELBELORPpsRueckmeldungenChargen.Charge";

            return sql;
        }

        private static void InitAfterRead(RmKosten item, ChargeKostenCachedProvider chargeKostenCache, string diffKostenLieferant)
        {
            // The report type decides which aggregated value becomes which cost field; types
            // without a case are only logged.
            switch (item.RueckmeldungTyp)
            {
                case ChargenkostenEnum.RueckmeldungsTyp.Arbeitsplatz:
                    item.KostenArbeitsplatz = item.IstApkostenBetriebGes;
                    item.KostenArbeitsplatzLohn = item.IstLokostenBetriebGes;
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung:
                    // Completion rows take over the stored costs of the produced batch when both
                    // batch and article are present and the cache has an entry.
                    if (!string.IsNullOrEmpty(item.Charge) && !string.IsNullOrEmpty(item.Artikelnummer)) // hier mit Charge und Artikelnummer die Charge-Kosten holen
                    {
                        ChargenKostenItem ck = chargeKostenCache.GetChargeKosten(item.Artikelnummer, item.AuspraegungId, item.Charge);
                        if (ck != null)
                        {
                            ck.CopyTo(item, false);
                        }
                    }
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.Fremdfertigung:
                    item.KostenFremdfertigung = item.IstGesamtpreis;
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.Kosten:
                    // Cost reports from the configured supplier are also added to KostenDifferenz,
                    // starting from 0 when it is still null; KostenKosten gets the total either
                    // way.
                    if (String.Equals(item.Lieferant, diffKostenLieferant))
                    {
                        item.KostenDifferenz = (item.KostenDifferenz ?? 0) + item.IstGesamtpreis;
                    }
                    item.KostenKosten = item.IstGesamtpreis;
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.Material:
                    // Material without batch or article is priced by its aggregated total. With
                    // both, stored batch costs are copied in and only then is the total used;
                    // without a cache entry no material cost is set.
                    if (string.IsNullOrEmpty(item.Charge) || string.IsNullOrEmpty(item.Artikelnummer))
                        item.KostenMaterial = item.IstGesamtpreis;
                    else    // hier mit Charge und Artikelnummer die Charge-Kosten holen
                    {
                        ChargenKostenItem ck = chargeKostenCache.GetChargeKosten(item.Artikelnummer, item.AuspraegungId, item.Charge);
                        if (ck != null)
                        {
                            // The queried average price is kept aside because CopyTo may overwrite
                            // Preis; it is restored when the copy leaves Preis null or 0.
                            var preis = item.Preis;
                            ck.CopyTo(item, false);
                            // Additional per-unit costs are scaled by this row's batch quantity,
                            // e.g. 0.5 per unit and quantity 40 give 20.
                            if ((decimal)(ck.ZusatzkostenPro1 ?? 0) != 0)
                            {
                                //Zusatztkosten pro 1 berechnen
                                item.Zusatzkosten = (decimal?)ck.ZusatzkostenPro1;
                                item.ZusatzkostenPro1 = ck.ZusatzkostenPro1 ?? 0d;
                                item.ZusatzkostenGesamt = (decimal)((ck.ZusatzkostenPro1 ?? 0) * (double)item.Menge); 
                            }
                            if ((item.Preis ?? 0) == 0 && preis != null)
                                item.Preis = preis;
                            item.KostenMaterial = item.IstGesamtpreis;
                        }
                    }
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.StillStand:
                    item.KostenStillstand = item.IstApkostenBetriebGes;
                    item.KostenStillstandLohn = item.IstLokostenBetriebGes;
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.Verschnitt:
                    item.KostenVerschnitt = item.IstGesamtpreis;
                    break;
                case ChargenkostenEnum.RueckmeldungsTyp.Werkzeug:
                    item.KostenWerkzeug = item.IstGesamtpreis;
                    break;
                // Unhandled types leave all cost fields as read and only write a verbose trace.
                default:
                    TraceLog.LogVerbose(string.Format("InitAfterRead: Rueckmeldungstyp '{0}' vergessen?", item.RueckmeldungTyp));
                    break;
            }
            // Only a positive difference marks the costs as manual; a negative or null difference
            // leaves the flag false.
            item.IstKostenManuell = (item.KostenDifferenz ?? 0) > 0;
            // Clears the dirty state so the freshly loaded item starts unmodified.
            item.SetDirty(false);
        }

        /// <summary>
        /// Sums batch quantities of completion reports whose key matches one in the list; a null
        /// list is treated as empty.
        /// </summary>
        public static decimal GetFertigmeldungenChargenmenge(Mandant man, List<string> artChargenList, DateTime? datumBis = null)
        {
            if (artChargenList == null)
                artChargenList = new List<string>();
            try
            {
                // Matching compares against keys built in SQL as article, '::', variant, '::',
                // batch, e.g. A1, 5 and C7 give A1::5::C7, so list entries must use that exact
                // form. The report type is written into the text as its numeric value.
                string clause = "r.Mandant = @Mandant " +
                      " AND r.BatchID = 0" +
                      string.Format(" AND r.Typ = {0}", (short)ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung) +
                    " AND ( r.Artikelnummer + '::' + CAST(r.AuspraegungID AS varchar(20)) + '::' + rc.Charge IN " +
                    " @ArtikelChargen )";
                // The upper date bound applies only when a valid date is given; otherwise all
                // matching reports count.
                if (datumBis != null && DateTimeHelper.IsValidDate(datumBis))
                {
                    clause += " AND r.DatumZeitEnde <= @DatumBis";
                }

                // Report headers come from KHKPPSRueckmeldungen with BatchID 0 and are joined to
                // their batch rows, and only the batch row quantities are summed.
                string sql = "SELECT SUM(rc.Menge) AS MengeCharge" +
                    " FROM KHKPPSRueckmeldungen  r  WITH (ReadUncommitted)  INNER JOIN  ELBELORPpsRueckmeldungenChargen  rc  WITH (ReadUncommitted)  " +
                    " ON rc.Mandant = r.Mandant AND rc.RueckmeldungID = r.RueckmeldungID AND rc.BatchID = r.BatchID" + 
                    " WHERE " + clause;

                var param = new
                {
                    Mandant = man.Id,
                    ArtikelChargen = artChargenList.ToArray(),
                    DatumBis = datumBis
                };

                return GenericDeviceDapper.ExecuteScalar<decimal>(man.MainDevice, sql, param);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sums batch quantities on document positions whose key matches the list, counting only
        /// document types with the posting flags in the clause; a null list is treated as empty.
        /// </summary>
        public static decimal GetWareneingangsBelegeChargenmenge(Mandant man, List<string> artChargenList, DateTime? lieferterminBis = null)
        {
            if (artChargenList == null)
                artChargenList = new List<string>();
            try
            {
                string clause = "bp.Mandant = @Mandant " +
                        " AND ba.Lagerbuchung = -1 AND ba.LagerbuchungWirkung = 1" +
                    " AND ( bp.Artikelnummer + '::' + CAST(bp.AuspraegungID AS varchar(20)) + '::' + bpc.Charge IN " +
                    " @ArtikelChargen )";

                // Filters on the position's delivery date, but only when a valid date is given.
                if (lieferterminBis != null && DateTimeHelper.IsValidDate(lieferterminBis))
                {
                    clause += " AND bp.Liefertermin <= @DatumBis";
                }

                // Joins positions to their batch rows, then to the document, and through its
                // Belegkennzeichen to the document type that carries the posting flags.
                string sql = "SELECT SUM(bpc.Menge) AS MengeCharge"
                    + " FROM"
                    + "  KHKEKBelegePositionen  bp  WITH (ReadUncommitted)"
                    + "  INNER JOIN KHKEKBelegePositionenChargen  bpc  WITH (ReadUncommitted)"
                    + "    ON bpc.Mandant = bp.Mandant AND bpc.BelPosID = bp.BelPosID"
                    + "  INNER JOIN KHKEKBelege  b  WITH (ReadUncommitted)"
                    + "	ON b.Mandant = bp.Mandant AND b.BelID = bp.BelID"
                    + "  INNER JOIN KHKEKBelegarten  ba  WITH (ReadUncommitted)"
                    + " ON ba.Kennzeichen = b.Belegkennzeichen"
                     + " WHERE "
                    + clause;

                var param = new
                {
                    Mandant = man.Id,
                    ArtikelChargen = artChargenList.ToArray(),
                    DatumBis = lieferterminBis
                };

                return GenericDeviceDapper.ExecuteScalar<decimal>(man.MainDevice, sql, param);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
