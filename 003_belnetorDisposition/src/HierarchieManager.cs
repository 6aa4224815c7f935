/*
 * Plans dispatch orders and assigns stock to them for one Mandant. PrepareAuftrage loads plans,
 * procurement rhythms, resource switches, PPS stock withdrawals and order templates, and has
 * AuftraegeManager build the orders. It adds one correction order per withdrawal and initialises
 * BestandManager from stock and receipts. It then sets the first stock level for each article and
 * location and hands stock to the orders until no resource switch forces a new pass. SaveResults
 * reads AuftraegeManager, BestandMgr and _manConfig, so it must run after PrepareAuftrage.
 */
using belnetor.Shared;
using Dapper;
using NLog;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Disposition
{
    public class HierarchieManager
    {
        private static Logger _logger = LogManager.GetCurrentClassLogger();

        public AuftraegeManager AuftraegeManager { get; private set; }
        public AutoDispoItemCollection TemplateAuftraege { get; private set; }
        public AutoDispoItemCollection HeadAuftraegeAsRessources { get; private set; }
        public Dictionary<string, List<AutoDispoItem>> AuftraegeRessDistributionSkiped { get; private set; } = new Dictionary<string, List<AutoDispoItem>>();
        public BestandManager BestandMgr { get; private set; } 

        private Dictionary<string, List<BeschaffungRhythmusItem>> _beschaffungRhythmus;
        private MandantConfig _manConfig;
        private Dictionary<string, List<DisPlanItem>> _plans;
        private RessSwitchManager _ressSwitchManager;

        /// <summary>
        /// Builds the lowercased key "article:variant:location", so ("A-1", 5, "LAGER") gives
        /// "a-1:5:lager". The _plans, receipt and stock dictionaries all use this same key format.
        /// </summary>
        private string ArtikelStandortKey(string artikelnummer, int auspraegungId, string standort)
        {
            return string.Format("{0}:{1}:{2}", artikelnummer, auspraegungId, standort).ToLower();
        }

        public void PrepareAuftrage(IDbConnection conn, IDbTransaction trans, short manId, MandantConfig manConfig, Dictionary<string, DisArtikel> artikelItems)
        {
            var sw = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, manId, "DisModel.AutoDispo.Prepare");
            _beschaffungRhythmus = BeschaffungRhythmusData.Get(conn, trans, manId);
            _manConfig = manConfig;
            // Plans are grouped case-insensitively by article, variant and location, so
            // differently cased spellings of the same article share one list.
            _plans = DisPlanData.GetAll(conn, trans, manId).GroupBy(g => new { Artikelnummer = g.Artikelnummer.ToLower(), g.AuspraegungId, Standort = g.Standort.ToLower()})
                .ToDictionary(d => string.Format("{0}:{1}:{2}", d.Key.Artikelnummer, d.Key.AuspraegungId, d.Key.Standort).ToLower(), d => d.ToList());
            _ressSwitchManager = new RessSwitchManager();
            _ressSwitchManager.Init(conn, trans, manId);
            var bestandsabgaenge = DisBestandData.GetPPSMaAbgaenge(conn, trans, manId);
            var templateAuftraege = AutoDispoData.GetAuftraegeTemplates(conn, trans, manId);
            AuftraegeManager = new AuftraegeManager();
            AuftraegeManager.PrepareAuftrageParallel(_plans, bestandsabgaenge, templateAuftraege, _beschaffungRhythmus);
            // The article is cached across consecutive withdrawals, and the lookup is repeated
            // only when the article number or variant changes.
            DisArtikel artikel = null;
            //PPS Ma Bestandsabgänge als Aufträge anlegen
            foreach (var abgang in bestandsabgaenge)
            {
                if (artikel == null || artikel.Artikelnummer != abgang.Artikelnummer || artikel.AuspraegungID != abgang.AuspraegungID)
                {
                    // This is a case-insensitive scan of every key, and withdrawals whose article
                    // is not found are skipped. The indexer on the next line uses the lowercased
                    // key, so stored keys are expected to be lowercase.
                    var first = artikelItems.FirstOrDefault(p => p.Key.ToLower() == string.Format("{0}:{1}", abgang.Artikelnummer.ToLower(), abgang.AuspraegungID));
                    if (first.Key == null)
                        continue;
                    artikel = artikelItems[string.Format("{0}:{1}", abgang.Artikelnummer, abgang.AuspraegungID).ToLower()];
                }
                // The quantity is made positive whatever its sign, so a withdrawal of -12 becomes
                // a Sollmenge of 12, and a null quantity gives 0.
                var menge = Math.Abs(abgang.MengeBasis ?? 0);
                var guid = Guid.NewGuid();
                // Start and end both fall on the movement date, and HauptId and InternalId share
                // one new Guid. IsPpsAbgangKorrektur marks these orders so that
                // ResetTopLevelBestand leaves them out.
                AuftraegeManager.ResultAuftraege.Add(new AutoDispoItem
                    {
                        HauptId = guid,
                        InternalId = guid,
                        Artikelnummer = abgang.Artikelnummer,
                        AuspraegungID = abgang.AuspraegungID,
                        Mandant = abgang.Mandant,
                        Standort = abgang.Standort,
                        Sollstarttermin = abgang.Bewegungsdatum,
                        Sollendetermin = abgang.Bewegungsdatum,
                        IsPpsAbgangKorrektur = true,
                        Sollmenge = menge,
                        Lagerfuehrung = -1,
                        Wiederbeschaffungszeit = artikel.WiederbeschaffungszeitIntern,
                        Beschaffungszyklus = (short)artikel.Beschaffungszyklus,
                        Planungszyklus = (short)artikel.Planungszyklus,
                        Prioritaet = 1
                    });
            }
            // Receipt article numbers are trimmed and lowercased before grouping, so they match
            // the keys of the stock dictionary.
            var bestandeZugaenge = DisBestandData.GetZugaenge(conn, trans, manId).GroupBy(g => new {Artikelnummer = g.Artikelnummer.Trim().ToLower(), g.AuspraegungID, Standort = g.Standort.ToLower()})
                .ToDictionary(d => ArtikelStandortKey(d.Key.Artikelnummer, d.Key.AuspraegungID, d.Key.Standort), d => d.ToList());
            // ToDictionary throws ArgumentException if two stock rows produce the same normalised
            // key.
            var bestaende = DisBestandData.Get(conn, trans, manId).ToDictionary(i => ArtikelStandortKey(i.Artikelnummer.Trim().ToLower(), i.AuspraegungID, i.Standort), i => i);
            BestandMgr = new BestandManager();
            BestandMgr.Init(_manConfig, artikelItems, bestaende, bestandeZugaenge);
            // Mode dates are switched before the stock is reset and distributed, because both of
            // those steps read the order dates.
            _ressSwitchManager.SwitchAuftragModeDate(AuftraegeManager.ResultAuftraege);
            ResetTopLevelBestand();
            DistributeBestand();
            AusfuerungsZeitenData.LogEnde(conn, trans, manId, "DisModel.AutoDispo.Prepare", sw);
        }

        public void SaveResults(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sw = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, manId, "DisModel.AutoDispo.Save");
            // The order hierarchy is flattened and bulk inserted, after which expiry records and
            // rhythm updates are written.
            AutoDispoData.BulkInsert(conn, trans, manId, AuftraegeManager.ResultAuftraege.Flattern());
            AusfuerungsZeitenData.LogEnde(conn, trans, manId, "DisModel.AutoDispo.Save", sw);
            SaveVerfall(conn, trans, manId);
            SaveBeshaffungsRhythmusStamm(conn, trans);
        }

        private void SaveBeshaffungsRhythmusStamm(IDbConnection conn, IDbTransaction trans)
        {
            // One UPDATE is run per item, and Dapper binds the parameters from the item's
            // properties by name.
            foreach (var item in AuftraegeManager.BeshaffungsRhythmusStammItems)
            {
                const string text = "UPDATE abaDisArtikel SET " +
                              "BeschaffungsRhythmusBeginnNext = @BeschaffungsRhythmusBeginnNext, " +
                              "BeschaffungsRhythmusEndeNext = @BeschaffungsRhythmusEndeNext, " +
                              "BeschaffungsRhythmusBeginnOvernext = @BeschaffungsRhythmusBeginnOvernext, " +
                              "BeschaffungsRhythmusEndeOvernext = @BeschaffungsRhythmusEndeOvernext " +
                              "where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungId";
                conn.Execute(text, item, trans);
            }
        }

        private void SaveVerfall(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Existing expiry rows for the Mandant are always deleted, but new rows are written
            // only when MhdAusschliessen is set.
            MHDVerfallData.Delete(conn, trans, manId);
            if (!_manConfig.MhdAusschliessen) 
                return;
            var auftraege = AuftraegeManager.ResultAuftraege.Flattern().ToList();
            // Only stock collections that still hold a positive batch with a real expiry date,
            // neither null nor DateTime.MaxValue, are examined.
            foreach (var best in BestandMgr.Bestaende.Values.Where(best => best.Values.Any(b => b.Menge > 0 && b.Verfallsdatum != null && b.Verfallsdatum != DateTime.MaxValue)))
            {
                foreach (var bestand in best.Values.Where(b =>
                    b.Menge > 0 && 
                    b.Verfallsdatum != null))
                {
                    // For each batch, the first order of the same collection that ends after the
                    // batch expires produces one record holding the batch's remaining quantity.
                    // For example, a batch expiring on the 10th and an order ending on the 12th
                    // give one record. A batch dated DateTime.MaxValue can never match.
                    var first = auftraege.FirstOrDefault(a =>
                        a.CollectionKey == best.CollectionKey &&
                        a.Sollendetermin > bestand.Verfallsdatum);
                    if (first == null)
                        continue;
                    var item = new MHDVerfallItem
                    {
                                   Mandant = first.Mandant,
                                   Artikelnummer = first.Artikelnummer,
                                   AuspraegungID = first.AuspraegungID ?? 0,
                                   Standort = first.Standort,
                                   Charge = bestand.Charge,
                                   Mhd = bestand.Verfallsdatum ?? DateTime.MaxValue,
                                   BestandVerfall = bestand.Menge
                    };
                    MHDVerfallData.Insert(conn, trans, item);
                }
            }
        }

        private void ResetTopLevelBestand()
        {
            string lastArtikelStandort = null;
            // The orders are sorted by key and then by end date, so the first order met for each
            // key is its earliest one.
            foreach (var item in AuftraegeManager.ResultAuftraege.Where(a => !a.IsPpsAbgangKorrektur).OrderBy(a => a.CollectionKey).ThenBy(a => a.Sollendetermin))
            {
                // Later orders with the same key are skipped, so each key gets one top-level stock
                // setting.
                if (!string.IsNullOrWhiteSpace(lastArtikelStandort) && lastArtikelStandort == item.CollectionKey)
                    continue;
                // Keys that appear among the head orders used as resources get no top-level stock
                // setting.
                if (AuftraegeManager.HeadAuftraegeAsRessources.FirstOrDefault(i => i.CollectionKey == item.CollectionKey) != null)
                    continue;
                BestandMgr.SetTopLevelBestand(item.CollectionKey, item.UnterdeckungRWDatum.GetValueOrDefault(), item.Sollendetermin.GetValueOrDefault());
                lastArtikelStandort = item.CollectionKey;
            }
        }

        private void DistributeBestand()
        {
            bool restart = true;
            // Each pass re-reads and re-sorts the flattened orders, because a resource switch can
            // change them. The loop ends only when a pass finishes without asking for a restart.
            while (restart)
            {
                var auftraege = AuftraegeManager.ResultAuftraege.Flattern()
                                .OrderBy(i => i.Prio)
                                .ThenBy(i => i.Sollendetermin.GetValueOrDefault());
                restart = false;
                DistributeBestand(auftraege, ref restart);
            }
        }

        private void DistributeBestand(IOrderedEnumerable<AutoDispoItem> auftraege, ref bool restart)
        {
            if (auftraege.Count() == 0)
                restart = false;
            foreach (var item in auftraege)
            {
                // The out parameter is overwritten for each order, and the first order that asks
                // for a restart ends the pass at once.
                DistributeBestand(item, out restart);
                if (restart)
                    return;
            }
        }

        private bool HasShiftHeadAuftragAsRessource(AutoDispoItem item)
        {
            return false;
        }
        
        private void DistributeBestand(AutoDispoItem item, out bool restart)
        {
            restart = false;
            // The parent is handled first, so parents take stock before their children, and a
            // restart raised on the parent's path stops this item too.
            if (item.Parent != null)
                DistributeBestand(item.Parent, out restart);
            if (restart) 
                return;
            restart = HasShiftHeadAuftragAsRessource(item);
            if (restart) 
                return;
            // The indexer throws KeyNotFoundException if no stock collection exists for the
            // order's key.
            var bestandCol = BestandMgr.Bestaende[item.CollectionKey];
            // The quantity requested is the required amount minus the part already marked as
            // unavailable.
            decimal menge = item.MengeBasisRequired - (item.NichtVerfuegbar ?? 0);
            DateTime forTermin = DateTime.MinValue;
            // For a top-level order, the target date is its end date plus the procurement cycle in
            // days, and never earlier than the planning horizon. It also falls back to the horizon
            // when it lies less than one cycle after it. For example, an end date on the 1st with
            // a 7-day cycle gives the 8th. With a horizon on the 5th the gap is 3 days, which is
            // less than 7, so the 5th is used. With a horizon on the 20th, the 20th is used.
            if (item.Parent == null)
            {
                forTermin = (item.Sollendetermin ?? DateTime.MinValue).AddDays(item.Beschaffungszyklus ?? 0);
                if (item.DisponierenHorizont != null && forTermin < item.DisponierenHorizont)
                    forTermin = item.DisponierenHorizont.GetValueOrDefault();
                if (item.DisponierenHorizont != null && ((forTermin - item.DisponierenHorizont).GetValueOrDefault().TotalDays < (double?)item.Beschaffungszyklus))
                    forTermin = item.DisponierenHorizont.GetValueOrDefault();
            }
            else
                forTermin = item.Sollendetermin ?? DateTime.MinValue;
            // Stock available by the target date is pulled up to the requested quantity and
            // attached to the order. The pulled total is kept for the resource-switch check below.
            var items = BestandMgr.Pull(item.CollectionKey, forTermin, menge);
            if (items.Any())
                item.AddMengeFromBestand(items);
            decimal pulledMenge = items.Sum(b => b.Menge);
            // Safety stock is considered only when the target date is on or after the collection's
            // last receipt date and Lagerfuehrung is not 0.
            if (forTermin >= bestandCol.MaxZugangDate && item.Lagerfuehrung != 0)
            {
                var sicherHeitsBestand = BestandMgr.GetSicherheitsMenge(item);
                // Once a collection is blocked by safety stock, later orders of that collection
                // skip this step.
                if (sicherHeitsBestand > 0 && !bestandCol.IsBlockedBySicherheitsBestand)
                {
                    // The shortfall is the safety stock minus the stock still valid by the target
                    // date. When MhdAusschliessen is set, batches expiring by the end date are
                    // left out. For example, a safety stock of 100 with 60 remaining gives a
                    // requirement of 40.
                    var values = bestandCol.Values.Where(b => b.ValidFrom <= forTermin);
                    if (_manConfig.MhdAusschliessen)
                        values = values.Where(b => b.Verfallsdatum == null || b.Verfallsdatum > item.Sollendetermin);
                    var sm = sicherHeitsBestand - values.Sum(b => b.Menge);
                    if (sm > 0)
                    {
                        item.SicherheitsMengeBedarf = sm;
                        BestandMgr.BlockSicherheitsMenge(item);
                    }
                }
            }
            // The required amount is read again after the pull. If the order becomes available
            // again only after its start, all of that remainder is marked as unavailable.
            menge = item.MengeBasisRequired;
            if (item.WiederVerfuegbarDatum != null && item.WiederVerfuegbarDatum > item.Sollstarttermin && menge > 0)
            {
                item.SetMengeNichtVerfuegbar(menge);
            }
            if (item.PpsRessourceErsetztDatum == null) 
                return;
            // Switching happens only for child orders with a replaced PPS resource that pulled
            // less than they need and end after the last receipt date.
            if (pulledMenge >= menge || !(item.Sollendetermin > BestandMgr.Bestaende[item.CollectionKey].MaxZugangDate) ||
                item.Parent == null) 
                return;
            // All orders of the same collection under a parent with the same key, ending no
            // earlier than this one, are switched for resource exhaustion, and the whole
            // distribution then starts over.
            var parentItems = AuftraegeManager.ResultAuftraege.Flattern()
                    .Where(a => a.CollectionKey == item.CollectionKey && a.Parent?.CollectionKey == item.Parent?.CollectionKey && item.Sollendetermin <= a.Sollendetermin);
            foreach (var p in parentItems)
                _ressSwitchManager.SwitchAuftrag(AuftraegeManager.ResultAuftraege, p, RessListeSwitchMode.RessExhaustion);
            restart = true;
        }
    }
}
