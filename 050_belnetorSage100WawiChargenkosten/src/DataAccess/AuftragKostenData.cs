/*
 * Works out and writes back batch-based costs for production orders. GetAuftragKosten loads an
 * order's cost records and, through InitSubAuftraege, recursively loads the orders whose
 * completion reports produced the batches it consumed, sharing one order cache so that each order
 * is loaded once. GetRootFas walks the same batch links the other way, up to the orders that sit
 * at the top. The update methods write the computed prices into material and completion reports,
 * stock bookings and stock levels. UpdateAuftragFertigungPreise prices sub-orders before their
 * parent, so child prices are in place first.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using static belnetor.Sage100.Wawi.Chargenkosten.Configuration.ChargenkostenEnum;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Logic;
using belnetor.Sage100.Wawi.Chargenkosten.Properties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Devices;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
    public static class AuftragKostenData
    {
        #region interface
        /// <summary>
        /// Returns the cached entry when the order was already loaded. Otherwise it loads the
        /// order's report costs, caches them and then descends into its sub-orders. currentLevel
        /// grows by one per recursion step, and levelsLoad of zero or less means no depth limit.
        /// </summary>
        public static AuftragKosten GetAuftragKosten(Mandant man, int belId, AuftraegeKosten auftraegeCache, ChargeKostenCachedProvider chargenCache, int levelsLoad, int currentLevel)
        {
            try
            {
                if (auftraegeCache.ContainsKey(belId))
                    return auftraegeCache[belId];

                // Rückmeldungsden eines Auftrages holen
                AuftragKosten auftragKosten = new AuftragKosten { FaBelId = belId, RmKosten = RmKostenData.Get(man, belId, chargenCache) };

                    // Cachen.
                auftraegeCache.Add(auftragKosten.FaBelId, auftragKosten);

                // Alle notwendigen rekursiven Daten von den SubAuftraegen holen
                InitSubAuftraege(man, auftragKosten, auftraegeCache, chargenCache, levelsLoad, currentLevel);
                return auftragKosten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Starts from every order that consumed the given article, variant and batch as material
        /// and climbs through the parent orders. It collects the topmost orders, or the orders
        /// reached beyond levelsUp. Both sets are HashSets, so an order reached on several paths is
        /// reported once, and the result has no fixed order.
        /// </summary>
        public static List<int> GetRootFas(Mandant man, string inArtikel, int inAuspraegungId, string inCharge, int levelsUp, int currentLevel, bool onlyInBestand)
        {
            try
            {
                var fasChecked = new HashSet<int>();
                var fasResult = new HashSet<int>();
                var allFas = GetUsedInFas(man, inArtikel, inAuspraegungId, inCharge, onlyInBestand);
                foreach (var fa in allFas)
                {
                    // fasChecked is shared across all start orders, so a parent already climbed
                    // from an earlier start order is not walked again.
                    FillRootFas(man, fa, fasChecked, fasResult, levelsUp, currentLevel, onlyInBestand);
                }

                return fasResult.ToList();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Adds belId to fasResult when it lies past the level limit or has no parent order;
        /// otherwise it recurses into each parent not yet visited. For example, with levelsUp = 2
        /// and a start level of 1, a grandparent reached at level 3 is added as a root without
        /// querying its own parents.
        /// </summary>
        public static void FillRootFas(Mandant man, int belId, HashSet<int> fasChecked, HashSet<int> fasResult, int levelsUp, int currentLevel, bool onlyInBestand)
        {
            try
            {
                if (levelsUp > 0 && currentLevel > levelsUp)
                {
                    fasResult.Add(belId);
                    return;
                }

                // A null set is replaced only locally, so visited orders are tracked within this
                // call tree but are not handed back to the caller.
                if (fasChecked == null)
                {
                    fasChecked = new HashSet<int>();
                }

                var parentFas = GetParentFas(man, belId, onlyInBestand);

                // An order without parents is a root; the loop below then has nothing to do.
                if (!parentFas.Any())
                {
                    fasResult.Add(belId);
                }

                foreach (var fa in parentFas)
                {
                    if (fasChecked.Contains(fa))
                    {
                        continue;
                    }

                    // Marking the parent before recursing stops cycles in the batch links from
                    // looping forever.
                    fasChecked.Add(fa);
                    FillRootFas(man, fa, fasChecked, fasResult, levelsUp, currentLevel + 1, onlyInBestand);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion


        #region private

        /// <summary>
        /// One result row of the sub-order query: the order whose completion report produced this
        /// article, variant and batch. InitSubAuftraege uses it to find the matching material cost
        /// record.
        /// </summary>
        private class FaArtikelCharge
        {
            public int BelId;
            public string Artikelnummer;
            public int AuspraegungId;
            public string Charge;
        }

        /// <summary>
        /// Looks up the existing cost-difference report of an order for one supplier. It returns
        /// null when no id is found or the report cannot be loaded, and it throws when the supplier
        /// is null or empty.
        /// </summary>
        public static Rueckmeldung GetKostenDifferenzRm(Mandant man, int faBelId, string lieferant)
        {
            try
            {
                if (string.IsNullOrEmpty(lieferant))
                    throw new ArgumentNullException("lieferant");

                const string qry = "SELECT RueckmeldungId FROM KHKPPSRueckmeldungen " +
                                          " WHERE Mandant = @Mandant AND BelId = @BelId " +
                                            " AND Lieferant = @Lieferant AND Typ = @Typ";

                var parameter = new { Mandant = man.Id, BelId = faBelId, Lieferant = lieferant, Typ = (short)RueckmeldungsTyp.KostenDifferenz };
                int rmId = man.MainDevice.ExecuteScalar<int>(qry, parameter);
                if (rmId == 0)
                {
                    return null;
                }

                // The report must be initialised with the client before Load can read it.
                var rm = new Rueckmeldung();
                rm.Init(man);
                if (rm.Load(rmId, 0))
                    return rm;
                else
                    return null;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reuses the supplier's cost-difference report of the order, or prepares a new one with
        /// type, order handle, user, supplier, timestamps and memo text. In both cases quantity and
        /// prices are refreshed. The report is only filled in here; nothing in this method saves
        /// it.
        /// </summary>
        public static Rueckmeldung GetDifferenzRueckmeldung(Mandant man, ChargenKostenItem chargeKosten, string lieferant)
        {
            try
            {
                // A missing order id turns into 0 here, so no existing report is found and a new
                // one is prepared.
                var rm = GetKostenDifferenzRm(man, chargeKosten.FaBelId.GetValueOrDefault(), lieferant);
                if (rm == null)
                {
                    rm = new Rueckmeldung();
                    rm.Init(man);
                    rm.RueckmeldungTyp = (short)RueckmeldungsTyp.KostenDifferenz;
                    rm.BelegHandle = chargeKosten.FaBelId.GetValueOrDefault();
                    rm.Mitarbeiternummer = man.Benutzer.Name;
                    rm.LieferantKonto = lieferant;
                    rm.DatumZeitStart = DateTime.Now;
                    rm.DatumZeitEnde = DateTime.Now;
                    rm.Meldung = Resources.rmMemoKostenDifferenz;
                }
                const string qry = "SELECT IstMenge FROM ELBELORPpsFaBelege " +
                                   " WHERE Mandant = @Mandant AND BelId = @BelId";

                var parameter = new { Mandant = man.Id, BelId = chargeKosten.FaBelId};

                // The order's actual quantity becomes both the total and the good quantity of the
                // report.
                rm.Menge = man.MainDevice.ExecuteScalar<decimal>(qry, parameter);
                rm.MengeGut = rm.Menge;

                rm.EinzelpreisIst = chargeKosten.KostenDifferenz.GetValueOrDefault();
                // Example: actual quantity 50 and a cost difference of 0.20 per unit give a total
                // price of 10.00.
                rm.GesamtpreisIst = rm.Menge * rm.EinzelpreisIst;

                rm.MandantenJahr = belnetor.OfficeLine.Integration.BasicFunctions.ManJahr;

                return rm;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Builds a reader over completion-report batches that match any of the given material
        /// article, variant and batch triples. The caller must dispose the reader. An empty or null
        /// list throws, because without the OR filter the query would return every completion
        /// report of the client.
        /// </summary>
        private static IDataReader GetSubAuftrageIdsReader(Mandant man, IList<RmKosten> rmsMa)
        {
            if (rmsMa == null || !rmsMa.Any())
                throw new ArgumentException("rmsMa should at least contain 1 item");

            const string qryBase = "SELECT DISTINCT r.BelId, r.Artikelnummer, r.AuspraegungID, rc.Charge " +
                                   " FROM KHKPPSRueckmeldungen r WITH (READUNCOMMITTED) " +
                                   " INNER JOIN KHKPPSRueckmeldungenChargen rc WITH (READUNCOMMITTED) " +
                                   "  ON r.Mandant = rc.Mandant AND r.RueckmeldungID = rc.RueckmeldungID " +
                                   " WHERE r.Mandant = @Mandant AND r.Typ = @Typ";

            var bldr = new StringBuilder();

            foreach (var rm in rmsMa)
            {
                // Each material report adds one bracketed condition and the conditions are joined
                // with OR, so a row matches when it fits any one of them.
                if (bldr.Length > 0)
                    bldr.Append(" OR ");
                // The values are written into the SQL text through ToSqlString instead of being
                // passed as parameters, because the number of triples varies.
                bldr.AppendFormat("(Artikelnummer = {0} AND AuspraegungID = {1} AND Charge = {2})", rm.Artikelnummer.ToSqlString(), rm.AuspraegungId, rm.Charge.ToSqlString());
            }

            var qry = qryBase;
            if (bldr.Length > 0)
            {
                qry += string.Format(" AND ({0})", bldr);
            }

            var parameter = new { Mandant = man.Id, Typ = ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung };

            var reader = man.MainDevice.ExecuteReader(qry, parameter);
            return reader;
        }

        /// <summary>
        /// Erstellen einer Liste mit Auftraegen, auf denen die Materialien der aktuellen Rückmeldungen verwendet wurden.
        /// </summary>
        /// <param name="man">Aktuelle Mandant.</param>
        /// <param name="auftrag">Aktueller Auftrag.</param>
        /// <returns>Liste mit Auftragsnummern</returns>
        private static List<FaArtikelCharge> GetFaBelIds(Mandant man, AuftragKosten auftrag)
        {
            // Material reports without a batch cannot be traced to a producing order and are left
            // out; with none left, no query is run and the list is empty.
            var result = new List<FaArtikelCharge>();
            var rmsMa = auftrag.RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Material && !string.IsNullOrEmpty(x.Charge)).ToList();
            if (!rmsMa.Any())
                return result;

            // The reader is disposed once all rows are copied into plain objects.
            using (var subAuftraege = GetSubAuftrageIdsReader(man, rmsMa))
            {
                while (subAuftraege.Read())
                {
                    result.Add(new FaArtikelCharge
                    {
                        Artikelnummer = ConversionHelper.ToString(subAuftraege["Artikelnummer"]),
                        AuspraegungId = subAuftraege["AuspraegungID"].ToInt32(),
                        Charge = ConversionHelper.ToString(subAuftraege["Charge"]),
                        BelId = subAuftraege["BelId"].ToInt32()
                    });
                }
            }
            return result;
        }

        /// <summary>
        /// Attaches, to each material cost record with a batch, the orders whose completion reports
        /// produced that batch. Each such order is loaded through GetAuftragKosten, one level
        /// deeper. It stops when the level limit is exceeded or the order has no material reports
        /// with batches.
        /// </summary>
        private static void InitSubAuftraege(Mandant man, AuftragKosten auftrag, AuftraegeKosten auftraegeCache, ChargeKostenCachedProvider chargenCache, int levelsLoad, int currentLevel)
        {
            if (levelsLoad > 0 & currentLevel > levelsLoad)
                return;

            // Alle Rückmeldungen, die Material beinhalten
            var rmsMa = auftrag.RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Material && !string.IsNullOrEmpty(x.Charge)).ToList();
            if (!rmsMa.Any())
                return;

            // Die benötigte Chargen suchen
            var fas = GetFaBelIds(man, auftrag);
            foreach (var item in fas)
            {
                // SubAuftragId mit Charge wird schon ermittelt und muss anhand von den ArtikelNr, AuspraegungsId & Chargen zugeordnet werden, ansonsten haben diverse SubAuftraege den selben BelId, auf welchen der gleiche Artikel mit verschiedenen Chargen Vebraucht wird.
                // Mit First, da rmsCharge auf jeden Fall vorhanden ist, (sonst Exception beim Holen der ChargenIds)
                var rmsCharge = auftrag.RmKosten.First(x =>
                                       x.Artikelnummer == item.Artikelnummer &&
                                       x.AuspraegungId == item.AuspraegungId &&
                                       x.Charge == item.Charge);

                // SubAuftrag holen
                if (rmsCharge.SubAuftrage.ContainsKey(item.BelId))
                    continue;

                // Hier wird es dann aurufrufen des eigentliche Select und rekursiven Ansore.
                rmsCharge.SubAuftrage.Add(item.BelId, GetAuftragKosten(man, item.BelId, auftraegeCache, chargenCache, levelsLoad, currentLevel + 1));
            }
        }

        /// <summary>
        /// Aktualisiert die Preise der Materialrückmeldungen anhand der Chargenkosten.
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="belIds">FA - BelId.</param>
        internal static void UpdatePreiseMaRueckmeldungen(Mandant man, int[] belIds)
        {
            // Uses the default settings: stock-booking unit costs are updated as well, no year
            // filter, no check on changed batch costs, only reports whose unit price actually
            // differs, and no minimum difference.
            UpdatePreiseMaRueckmeldungen(man, true, null, false, true, null, belIds);
        }

        
        /// <summary>
        /// Recomputes the actual unit and total price of material reports from the batch unit costs
        /// of the consumed batches and returns the number of rows the update reports. When
        /// updateLagerbuchungMek is set, the stock bookings are updated first. The filters on
        /// changed prices compare against the stored unit price, so updating the reports first
        /// would make those filters drop every row for the booking update.
        /// </summary>
        public static int UpdatePreiseMaRueckmeldungen(Mandant man, bool updateLagerbuchungMek, short? jahr, bool? nurKostenGeaendert, bool? nurEinzelpreisDifferenz, decimal? mindestEinzelpreisDifferenz, int[] belIds)
        {
            try
            {
                if (updateLagerbuchungMek)
                {
                    UpdatePreiseMaRueckmeldungenLagerbuchungMek(man, jahr, nurKostenGeaendert, nurEinzelpreisDifferenz, mindestEinzelpreisDifferenz, belIds);
                }

                TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsMaLagerbuchung);
                // Collects the HAVING conditions; each new condition is joined with AND to the
                // ones before it.
                var qry = "";
                if (nurEinzelpreisDifferenz.HasValue && nurEinzelpreisDifferenz.Value)
                {
                    if (!string.IsNullOrWhiteSpace(qry))
                        qry += " AND ";
                    // Keeps only reports whose computed unit price differs from the stored one;
                    // the stored price is read through MIN because it is not part of the GROUP BY.
                    qry += " (ISNULL((SUM(c.USER_EK * rc.Menge) / ISNULL(r.Menge, 0)), 0) <> MIN(ISNULL(r.IstEinzelpreis, 0)))";
                }

                if (mindestEinzelpreisDifferenz.HasValue)
                {
                    if (!string.IsNullOrWhiteSpace(qry))
                        qry += " AND ";
                    // Keeps only reports whose absolute price difference reaches the given
                    // minimum; both conditions can apply together.
                    qry += " (ABS(ISNULL((SUM(c.USER_EK * rc.Menge) / ISNULL(r.Menge, 0)), 0) - MIN(ISNULL(r.IstEinzelpreis, 0))) >= @MinDiffEinzelpreis)";
                }

                // Materialverbrauchh aktualisieren
                string sql = @" ;WITH ChargeRMMa(Mandant, RueckmeldungId, BatchID, EP, Menge) AS 
                         (
                     SELECT r.Mandant, r.RueckmeldungID, r.BatchID
                    , (SUM(c.USER_EK * rc.Menge) / ISNULL(r.Menge, 0)) EP
                    , ISNULL(r.Menge, 0) AS Menge
                    FROM ELBELORPpsRueckmeldungen r WITH (readuncommitted)
                    INNER JOIN ELBELORPpsRueckmeldungenChargen rc WITH (readuncommitted)
                        ON r.Mandant = rc.Mandant AND r.RueckmeldungId = rc.RueckmeldungId AND r.BatchID = rc.BatchID
                    INNER JOIN ELBELORChargen c WITH (readuncommitted)
                        ON r.Mandant = c.Mandant AND r.Artikelnummer = c.Artikel AND r.AuspraegungID = c.AuspraegungID AND rc.Charge = c.Charge
                    WHERE r.Mandant = @Mandant AND r.Typ = 2 and r.BatchID = 0 AND ISNULL(r.Menge, 0) <> 0";
                // Without ids the update runs over all matching reports of the client.
                if (belIds != null && belIds.Any())
                    sql += " and r.BelID in @belIds";
                sql += @"    AND ISNULL(c.USER_EK, 0) <> 0";

                if (jahr.HasValue)
                    sql += @" AND (YEAR(r.DatumZeitStart) = @Jahr)";
                if (nurKostenGeaendert.HasValue && nurKostenGeaendert.Value)
                    sql += @" AND c.USER_IstKostenGeaendert = -1";
                sql += @"    GROUP BY r.Mandant, r.RueckmeldungID, r.BatchID, ISNULL(r.Menge, 0)";
                if (!string.IsNullOrWhiteSpace(qry))
                    sql += " HAVING " + qry;

                // The CTE ends here and is consumed only by the UPDATE that follows in the same
                // statement.
                sql += @" )";
                    // Update
                sql += @" UPDATE ELBELORPpsRueckmeldungen SET IstEinzelpreis = ChargeRMMa.EP
    , IstGesamtpreis = ChargeRMMa.EP * ELBELORPpsRueckmeldungen.Menge
    FROM ELBELORPpsRueckmeldungen 
    INNER JOIN ChargeRMMa 
    ON ChargeRMMa.Mandant = ELBELORPpsRueckmeldungen.Mandant AND ChargeRMMa.RueckmeldungId = ELBELORPpsRueckmeldungen.RueckmeldungID AND ChargeRMMa.BatchID = ELBELORPpsRueckmeldungen.BatchID
    WHERE ChargeRMMa.Mandant = @Mandant";
                // The timeout is lifted only for this statement and is reset afterwards and in the
                // error path, so later commands on the shared device run with their normal timeout
                // again.
                man.MainDevice.ConnectionSettings.NoTimeout = true;

                var parameter = new { Mandant = man.Id, Jahr = jahr, MinDiffEinzelpreis = mindestEinzelpreisDifferenz, belIds = belIds };

                var result = man.MainDevice.Execute(sql, parameter);
                man.MainDevice.ConnectionSettings.NoTimeout = false;

                return result;
            }
            catch (Exception ex)
            {
                man.MainDevice.ConnectionSettings.NoTimeout = false;
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Uses the same price calculation and filters as UpdatePreiseMaRueckmeldungen, but writes
        /// the computed unit price into the unit cost field of the stock bookings linked to each
        /// report. It must run while the reports still hold their old prices, so that the
        /// difference filters still match.
        /// </summary>
        private static int UpdatePreiseMaRueckmeldungenLagerbuchungMek(Mandant man, short? jahr, bool? nurKostenGeaendert, bool? nurEinzelpreisDifferenz, decimal? mindestEinzelpreisDifferenz, int[] belIds)
        {
            try
            {
                TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsMaLagerbuchung);
                var qry = "";
                if (nurEinzelpreisDifferenz.HasValue && nurEinzelpreisDifferenz.Value)
                {
                    if (!string.IsNullOrWhiteSpace(qry))
                        qry += " AND ";
                    qry += " (ISNULL((SUM(c.USER_EK * rc.Menge) / ISNULL(r.Menge, 0)), 0) <> MIN(ISNULL(r.IstEinzelpreis, 0)))";
                }

                if (mindestEinzelpreisDifferenz.HasValue)
                {
                    if (!string.IsNullOrWhiteSpace(qry))
                        qry += " AND ";
                    qry += " (ABS(ISNULL((SUM(c.USER_EK * rc.Menge) / ISNULL(r.Menge, 0)), 0) - MIN(ISNULL(r.IstEinzelpreis, 0))) >= @MinDiffEinzelpreis)";
                }

                // Materialverbrauch aktualisieren
                string sql = @" ;WITH ChargeRMMa(Mandant, RueckmeldungId, BatchID, EP, Menge) AS 
                 (
                 SELECT r.Mandant, r.RueckmeldungID, r.BatchID
                , (SUM(c.USER_EK * rc.Menge) / ISNULL(r.Menge, 0)) EP
                , ISNULL(r.Menge, 0) AS Menge
                FROM ELBELORPpsRueckmeldungen r WITH (readuncommitted)
                INNER JOIN ELBELORPpsRueckmeldungenChargen rc WITH (readuncommitted)
                    ON r.Mandant = rc.Mandant AND r.RueckmeldungId = rc.RueckmeldungId AND r.BatchID = rc.BatchID
                INNER JOIN ELBELORChargen c WITH (readuncommitted)
                    ON r.Mandant = c.Mandant AND r.Artikelnummer = c.Artikel AND r.AuspraegungID = c.AuspraegungID AND rc.Charge = c.Charge
                WHERE r.Mandant = @Mandant and r.BatchID = 0 AND r.Typ = 2 AND ISNULL(r.Menge, 0) <> 0";
                if (belIds != null && belIds.Any())
                    sql += " and r.BelID in @belIds";
                // Batches with zero unit cost are excluded, so they neither add to the weighted
                // sum nor produce a price.
                sql += @"
                AND ISNULL(c.USER_EK, 0) <> 0";

                if (jahr.HasValue)
                    sql += @" AND (YEAR(r.DatumZeitStart) = @Jahr)";
                if (nurKostenGeaendert.HasValue && nurKostenGeaendert.Value)
                    sql += @" AND c.USER_IstKostenGeaendert = -1";
                sql += @"
                GROUP BY r.Mandant, r.RueckmeldungID, r.BatchID, ISNULL(r.Menge, 0)";
                if (!string.IsNullOrWhiteSpace(qry))
                    sql += " HAVING " + qry;
                sql += " )";
                // The bookings are reached through the report-to-booking link table; a report
                // without linked bookings changes nothing.
                sql += @" UPDATE ELBELORLagerplatzbuchungen SET MEK = ChargeRMMa.EP
                FROM ELBELORLagerplatzbuchungen
                INNER JOIN 
                ELBELORPpsRueckmeldungenLager
                    ON ELBELORPpsRueckmeldungenLager.Mandant = ELBELORLagerplatzbuchungen.Mandant AND ELBELORPpsRueckmeldungenLager.LagerbuchungID = ELBELORLagerplatzbuchungen.BuchungsID
                INNER JOIN 
                ELBELORPpsRueckmeldungen
                    ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenLager.Mandant AND ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenLager.RueckmeldungID AND ELBELORPpsRueckmeldungen.BatchID = ELBELORPpsRueckmeldungenLager.BatchID
                INNER JOIN ChargeRMMa
                ON ChargeRMMa.Mandant = ELBELORPpsRueckmeldungen.Mandant AND ChargeRMMa.RueckmeldungId = ELBELORPpsRueckmeldungen.RueckmeldungID AND ChargeRMMa.BatchID = ELBELORPpsRueckmeldungen.BatchID
                WHERE ChargeRMMa.Mandant = @Mandant";
                man.MainDevice.ConnectionSettings.NoTimeout = true;

                var parameter = new { Mandant = man.Id, Jahr = jahr, MinDiffEinzelpreis = mindestEinzelpreisDifferenz, belIds = belIds };


                var result = man.MainDevice.Execute(sql, parameter);
                man.MainDevice.ConnectionSettings.NoTimeout = false;

                return result;
            }
            catch (Exception ex)
            {
                man.MainDevice.ConnectionSettings.NoTimeout = false;
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets the unit price of the stock records that the stock bookings of the order's
        /// completion reports point to.
        /// </summary>
        private static void UpdatePreisePpsFmLagerBestaende(Mandant man, int belId, decimal einzelpreis)
        {
            try
            {
                // Fertigungsmeldungen auf FA->Preise bekommen hat.
                string tableName = "ELBELORLagerplatzbestaende";
                string sql = @"UPDATE " + tableName + @"
                  SET Einzelpreis = @Einzelpreis 
                FROM ELBELORLagerplatzbestaende
                INNER JOIN ELBELORLagerplatzbuchungen
	                ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerplatzbuchungen.Mandant AND ELBELORLagerplatzbestaende.BestandsID = ELBELORLagerplatzbuchungen.BestandsID
                INNER JOIN ELBELORPpsRueckmeldungenLager rl
                    ON ELBELORLagerplatzbuchungen.Mandant = rl.Mandant AND ELBELORLagerplatzbuchungen.BuchungsID = rl.LagerbuchungID
                INNER JOIN ELBELORPpsRueckmeldungen r
                    ON rl.Mandant = r.Mandant AND rl.RueckmeldungID = r.RueckmeldungID
                WHERE r.Mandant = @Mandant AND r.belid = @BelId AND r.Typ = @Typ";            // Typ = 6 - Fertigmeldung

                // Every stock record reached through these bookings gets the same unit price,
                // whatever its quantity.
                var parameter = new { Mandant = man.Id, BelId = belId, Typ = (short)RueckmeldungsTyp.Fertigmeldung, Einzelpreis = einzelpreis };

                man.MainDevice.Execute(sql, parameter);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Prices sub-orders depth first, then writes this order's unit price into its completion
        /// reports and, if requested, into their stock bookings and stock levels.
        /// </summary>
        public static void UpdateAuftragFertigungPreise(Mandant man, AuftragKosten auftragKosten, ChargeKostenCachedProvider chargenCache, bool updateLagerbuchung, bool updateLagerbestaende)
        {
            try
            {
                var rmsMa = auftragKosten.RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung && !string.IsNullOrEmpty(x.Charge)).ToList();
                foreach (var rmMa in rmsMa)
                {
                    if (rmMa.SubAuftrage.Any())
                    {
                        var subFa = rmMa.SubAuftrage[0];
                        UpdateAuftragFertigungPreise(man, subFa, chargenCache, updateLagerbuchung, updateLagerbestaende);
                    }
                }

                // A zero price is only logged and is still written.
                if (auftragKosten.EinzelPreis == 0)
                {
                    TraceLog.LogVerbose(string.Format("Fertigungsauftrag '{0}': AuftragKosten.EinzelPreis = 0", auftragKosten.FaBelId));
                }

                TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsFM);

                // The completion reports are always updated; bookings and stock levels only when
                // their flags are set.
                UpdatePreiseFmRrueckmeldungen(man, auftragKosten.FaBelId, auftragKosten.EinzelPreis);

                if (updateLagerbuchung)
                {
                    TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsFmLagerbuchung);
                    UpdatePreisePpsFmLagerBuchungen(man, auftragKosten.FaBelId, auftragKosten.EinzelPreis);
                }

                if (updateLagerbestaende)
                {
                    TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsFmLagerbestand);
                    UpdatePreisePpsFmLagerBestaende(man, auftragKosten.FaBelId, auftragKosten.EinzelPreis);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Example: a unit price of 2.50 and a good quantity of 40 give an actual total price of
        /// 100.00.
        /// </summary>
        private static void UpdatePreiseFmRrueckmeldungen(Mandant man, int belId, decimal einzelpreis)
        {
            const string sql = @"UPDATE KHKPPSRueckmeldungen
                                    SET IstEinzelpreis = @Einzelpreis 
                                      , IstGesamtpreis = @Einzelpreis * MengeGut
                                    WHERE Mandant = @Mandant AND BelID = @BelID AND Typ = @Typ";

            var parameter = new { Mandant = man.Id, BelId = belId, Typ = (short)RueckmeldungsTyp.Fertigmeldung, Einzelpreis = einzelpreis };

            man.MainDevice.Execute(sql, parameter);

        }

        /// <summary>
        /// The cost price is stored as a total, unit price times base quantity, while the batch
        /// cost field keeps the unit price. Example: 2.50 on 40 base units gives 100.00.
        /// </summary>
        private static void UpdatePreisePpsFmLagerBuchungen(Mandant man, int belId, decimal einzelpreis)
        {
            // Fertigungsmeldungen auf FA->Preise bekommen hat.
            const string sql = @" UPDATE ELBELORLagerplatzbuchungen
                 SET Einstandspreis = @Einstandspreis * MengeBasis 
                   , USER_ChargenKosten = @ChargenKosten
                FROM ELBELORLagerplatzbuchungen
                INNER JOIN ELBELORPpsRueckmeldungenLager rl
                   ON ELBELORLagerplatzbuchungen.Mandant = rl.Mandant AND ELBELORLagerplatzbuchungen.BuchungsID = rl.LagerbuchungID
                INNER JOIN ELBELORPpsRueckmeldungen r
                   ON rl.Mandant = r.Mandant AND rl.RueckmeldungID = r.RueckmeldungID
                WHERE r.Mandant = @Mandant AND r.belid = @BelId AND r.Typ = @Typ";

            var parameter = new { Mandant = man.Id, BelId = belId, Typ = (short)RueckmeldungsTyp.Fertigmeldung, Einstandspreis = einzelpreis, ChargenKosten = einzelpreis };
            man.MainDevice.Execute(sql, parameter);

        }

        /// <summary>
        /// Returns the orders that consumed, as material, a batch produced by a completion report
        /// of the given order; the reader is disposed after reading.
        /// </summary>
        private static List<int> GetParentFas(Mandant man, int belId, bool onlyInBestand)
        {
            var belNrs = new List<int>();
            using (var parentFas = GetParentAuftrageReader(man, belId, onlyInBestand))
            {
                while (parentFas.Read())
                {
                    belNrs.Add(parentFas["BelId"].ToInt32());
                }
            }
            return belNrs;
        }

        /// <summary>
        /// Returns each order that has a material report for exactly this article, variant and
        /// batch. DISTINCT keeps an order with several such reports from being listed twice.
        /// </summary>
        private static List<int> GetUsedInFas(Mandant man, string artikel, int auspraegungId, string charge, bool onlyInBestand)
        {
            var belNrs = new List<int>();

            // The CTE has to come first, because the SELECT reads from it.
            string tmpQry = GetRmArtChargeQryCte(man, onlyInBestand);
            tmpQry += " SELECT DISTINCT BelId FROM rmArtCh " +
                      " WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Charge = @Charge AND Typ = @Typ";

            var parameter = new { Mandant = man.Id, Artikelnummer = artikel, AuspraegungID = auspraegungId, Charge = charge, Typ = (short)RueckmeldungsTyp.Material };


            using (var reader = man.MainDevice.ExecuteReader(tmpQry, parameter))
            {
                while (reader.Read())
                {
                    belNrs.Add(reader["BelId"].ToInt32());
                }
            }
            return belNrs;
        }

        /// <summary>
        /// Self-join on the CTE: the completion side is limited to the given order, and the
        /// material side yields the orders that used the same article, variant and batch. The
        /// caller must dispose the reader.
        /// </summary>
        private static IDataReader GetParentAuftrageReader(Mandant man, int belId, bool onlyInBestand)
        {
            string tmpQry = GetRmArtChargeQryCte(man, onlyInBestand);
            tmpQry += " SELECT DISTINCT rmFMasMA.BelId FROM rmArtCh rmFM " +
                         "INNER JOIN rmArtCh rmFMasMA " +
                         " ON rmFM.Mandant = rmFMasMA.Mandant " +
                         " AND rmFM.Artikelnummer = rmFMasMA.Artikelnummer " +
                         " AND rmFM.AuspraegungID = rmFMasMA.AuspraegungID " +
                         " AND rmFM.Charge = rmFMasMA.Charge " +
                         " WHERE rmFM.Mandant = @Mandant" +
                       string.Format(" AND rmFM.Typ = {0}", (short)RueckmeldungsTyp.Fertigmeldung) +
                       string.Format(" AND rmFMasMA.Typ = {0}", (short)RueckmeldungsTyp.Material) +
                       " AND rmFM.BelId = @BelID ORDER BY rmFMasMA.BelId DESC";

            var parameter = new { Mandant = man.Id, BelID = belId };

            var reader = man.MainDevice.ExecuteReader(tmpQry, parameter);
            return reader;
        }

        /// <summary>
        /// Builds the opening CTE that lists client, order, report type, article, variant and batch
        /// for each report batch line. Callers must append a SELECT on it in the same statement.
        /// </summary>
        private static string GetRmArtChargeQryCte(Mandant man, bool onlyInBestand)
        {
            string sqlBestand = Logic.BasicFunctions.GetBestandChargen(man);

            // The leading semicolon ends any statement before it, which SQL Server requires before
            // WITH.
            string tmpQry = " ;WITH rmArtCh(Mandant, BelId, Typ, Artikelnummer, AuspraegungID, Charge) AS " +
            " (" +
            "   SELECT r.Mandant, r.BelId, r.Typ, r.Artikelnummer, r.AuspraegungID, rc.Charge " +
            "  FROM ELBELORPpsRueckmeldungen r with (readuncommitted) " +
            "   INNER JOIN ELBELORPpsRueckmeldungenChargen rc with (readuncommitted)" +
            "    ON r.Mandant = rc.Mandant AND r.RueckmeldungId = rc.RueckmeldungId AND rc.BatchID = r.BatchID";

            // With onlyInBestand, only batches are kept whose article, variant and batch key,
            // joined with '::', appears in the list that GetBestandChargen's query returns.
            if (onlyInBestand)
                tmpQry += " AND r.Artikelnummer + '::' + CONVERT(varchar(10), r.AuspraegungID) + '::' + rc.Charge IN ( " + sqlBestand + " )";

            tmpQry += " ) ";
            return tmpQry;
        }

        #endregion
    }
}
