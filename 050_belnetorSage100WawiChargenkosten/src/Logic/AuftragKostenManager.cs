/*
 * Builds, calculates and saves cost trees for production orders (FAs). The Init methods resolve
 * root orders upward from a Beleg id or a batch cost item, up to LevelsUp levels, and load each
 * root's tree down to LevelsDown into AuftraegeKosten. If configured, they also spread extra costs
 * from goods receipts and delivery notes over the material feedbacks. CalculateAuftrage and
 * SaveCalculations then act only on the orders loaded so far: they calculate each tree, copy
 * finished-goods costs into the cached batch cost items, and write prices back. HandlePpsDelete
 * stores a feedback's price as temporary data, and CalcPreisePpsMaterial later reads and deletes
 * it before repricing a material feedback from batch prices. The caches and guard sets live as
 * long as the instance, so each order or batch is handled at most once per instance or per run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Chargenkosten.Entities;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Data;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
using belnetor.Sage100.Wawi.Chargenkosten.Properties;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    public class AuftragKostenManager
    {
        private readonly Mandant _man;
        /// <summary>
        /// The same provider is handed to the tree loader and to UpdateAuftragFertigungPreise, and
        /// SynchWithChargenCacheIntern writes into the items it returns.
        /// </summary>
        private ChargeKostenCachedProvider _chargenkostenCacheProv;

        /// <summary>
        /// Passed as auftraegeCache to GetAuftragKosten and never cleared here. InitAuftragIntern
        /// skips ids found in it, and InitAuftragZusatzkosten falls back to it for sub-orders that
        /// are not roots.
        /// </summary>
        private readonly AuftraegeKosten _auftraegeKostenCache;

        /// <summary>
        /// Handed to every Calculate call and never cleared in this class, so whatever Calculate
        /// records there carries over across roots and across repeated CalculateAuftrage calls.
        /// </summary>
        private System.Collections.Generic.List<int> _calculated;

        private KostenConfig _config;
        private Message _message;
        /// <summary>
        /// Filled by FillRootFas and only ever added to, so it collects the roots of every
        /// InitAuftrag call on this instance.
        /// </summary>
        private HashSet<int> _rootAuftrage;

        public HashSet<int> RootAuftraege => _rootAuftrage;

        public Message Message
        {
            // Created lazily, so the getter never returns null unless null is assigned again
            // through the setter.
            get { return _message ?? (_message = new Message()); }
            set { _message = value; }
        }

        private AuftraegeKosten _auftrageKosten;

        public AuftraegeKosten AuftraegeKosten
        {
            get { return _auftrageKosten ?? (_auftrageKosten = new AuftraegeKosten()); }
            set { _auftrageKosten = value; }
        }

        private ApplicationStateInfo _errors;

        /// <summary>
        /// Collects errors from loading, extra-cost distribution and license checks; those paths
        /// log the error here instead of throwing it.
        /// </summary>
        public ApplicationStateInfo Errors
        {
            get { return _errors ?? (_errors = new ApplicationStateInfo()); }
            set { _errors = value; }
        }

        private bool _calcChargenMitBestandOnly;

        /// <summary>
        /// Passed as onlyInBestand to the root search, so it has to be set before any Init method
        /// is called to take effect.
        /// </summary>
        public bool CalcChargenMitBestandOnly
        {
            get { return _calcChargenMitBestandOnly; }
            set { _calcChargenMitBestandOnly = value; }
        }

        //nicht auf der Config sondern extra,weil sie von der UI überschrieben wird
        public bool CalcZusatzkostenChargenkostenInFertigmeldung = true;

        public bool CalcZusatzkostenChargenkostenInMaterialRueckmeldung = true;

        /// <summary>
        /// Konstruktor.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="config"></param>
        /// <param name="chargenkostenCacheProv"></param>
        public AuftragKostenManager(Mandant man, KostenConfig config, ChargeKostenCachedProvider chargenkostenCacheProv)
        {
            // Mandant and config are required. A missing cache provider is replaced by a new one
            // built for the same Mandant.
            _man = man ?? throw new ArgumentNullException("man");
            _config = config ?? throw new ArgumentNullException("config");
            _chargenkostenCacheProv = chargenkostenCacheProv ?? new ChargeKostenCachedProvider(_man);

            _auftraegeKostenCache = new AuftraegeKosten();
            _calculated = new System.Collections.Generic.List<int>();

            _rootAuftrage = new HashSet<int>();

            // Guards InitAuftragZusatzkosten so that each order's extra costs are distributed at
            // most once per instance.
            _auftragZusatzkostenInited = new HashSet<int>();
        }

        /// <summary>
        /// Initialize the Auftrag with the given Bel-Id.
        /// Finds root-fas for the faId and initializes their costs.
        /// </summary>
        public void InitAuftrag(int belId)
        {
            // Adds the roots found for belId into RootAuftraege, starting at level 1 and bounded
            // by LevelsUp.
            AuftragKostenData.FillRootFas(_man, belId, null, RootAuftraege, _config.LevelsUp, currentLevel: 1,
                onlyInBestand: CalcChargenMitBestandOnly);

            // The whole set is walked, including roots from earlier calls, but InitAuftragIntern
            // returns at once for ids that are already loaded.
            foreach (var rootId in RootAuftraege)
                InitAuftragIntern(rootId);
        }

        /// <summary>
        /// Initialize the Auftrag with the given ChargenKosten.
        /// Finds FAs for the ChargenKostenItem and initializes root-fas and their costs.
        /// </summary>
        /// <param name="kosten"></param>
        public void InitAuftraegeForChargeKosten(ChargenKostenItem kosten)
        {
            // Each id returned here is passed back into InitAuftrag, which runs the root search
            // again from that id and then loads whatever roots it adds.
            var l = AuftragKostenData.GetRootFas(_man, kosten.Artikel, kosten.AuspraegungId, kosten.Charge,  _config.LevelsUp, currentLevel: 1, 
                onlyInBestand: CalcChargenMitBestandOnly);

            foreach (var rootId in l) 
                InitAuftrag(rootId);
        }

        /// <summary>
        /// Initialize the Auftrag with the given ChargenKosten.
        /// Finds FAs for the ChargenKostenItems and initializes root-fas and their costs.       
        /// </summary>
        /// <param name="listKosten"></param>
        public void InitAuftraegeForChargenKosten(IEnumerable<ChargenKostenItem> listKosten)
        {
            // A null list is ignored without any change or error.
            if (listKosten == null) return;
            foreach (var kosten in listKosten)
                InitAuftraegeForChargeKosten(kosten);
        }

        private void InitAuftragIntern(int belId)
        {
            // An id already loaded as a root, or already present in the cache as part of another
            // tree, is not loaded again as a separate root.
            if (AuftraegeKosten.ContainsKey(belId))
                return;

            if (_auftraegeKostenCache.ContainsKey(belId))
                return;

            try
            {
                TraceLog.LogVerbose(string.Format(Resources.StatusInitializingAuftragKostenTree, belId));
                Message.DoStatusSet(string.Format(Resources.StatusInitializingAuftragKostenTree, belId));

                // Loads the tree down to LevelsDown levels, sharing the order and batch caches so
                // that sub-orders and batches loaded once are reused.
                var addAuftrag = AuftragKostenData.GetAuftragKosten(_man, belId, auftraegeCache: _auftraegeKostenCache,
                    chargenCache: _chargenkostenCacheProv, levelsLoad: _config.LevelsDown,
                    currentLevel: 1);
                // The order is added only after a successful load. If loading throws, the id stays
                // absent, so a later Init call tries again.
                AuftraegeKosten.Add(belId, addAuftrag);

                // Extra costs are distributed only right after a fresh load, never for orders that
                // were skipped above.
                if (_config.ReadFaZusatzkosten)
                {
                    InitAuftragZusatzkosten(belId);
                }
            }
            catch (Exception e)
            {
                // The exception is logged and recorded in Errors but not rethrown, so InitAuftrag
                // goes on with the remaining roots.
                TraceLog.LogException(e);
                belnetor.OfficeLine.Integration.BasicFunctions.LogError(e, Errors);
            }
            finally
            {
                // Runs in finally so that the status text is cleared on both success and failure.
                Message.DoStatusReset();
            }
        }

        private HashSet<int> _auftragZusatzkostenInited;

        private void InitAuftragZusatzkosten(int belId)
        {
            // Only orders present in one of the two dictionaries have feedback data to work on.
            if (!AuftraegeKosten.ContainsKey(belId)
                && !_auftraegeKostenCache.ContainsKey(belId))
                return;

            if (_auftragZusatzkostenInited.Contains(belId))
                return;
            // Marked before any work is done, so that recursion through sub-orders that lead back
            // to this id stops, and a run that failed is not repeated.
            _auftragZusatzkostenInited.Add(belId);

            try
            {
                //find fa-richtig
                AuftragKosten auftragKosten = null;
                if (AuftraegeKosten.ContainsKey(belId))
                    auftragKosten = AuftraegeKosten[belId];
                else
                {
                    if (_auftraegeKostenCache.ContainsKey(belId))
                        auftragKosten = _auftraegeKostenCache[belId];
                }

                if (auftragKosten == null)
                    return;

                TraceLog.LogVerbose(string.Format(Resources.StatusInitializingAuftragZusatzkosten, belId));

                // Only material feedbacks with a non-zero quantity and a batch number can carry
                // extra costs from receipts or delivery notes.
                var rmList = auftragKosten.RmKosten
                    .Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Material
                                && x.Menge != 0 && !string.IsNullOrEmpty(x.Charge)).ToList(); 

                //init root fas der Subfas
                if (rmList.Any(r => r.SubAuftrage.Any()))
                {
                    // Sub-orders consumed by this order are handled first, through recursion,
                    // before this order's own feedbacks.
                    var rmListOfTypeFa = rmList.Where(r => r.SubAuftrage.Any()).ToList();
                    var subFaBelIds = new List<int>();
                    foreach (var rmKosten in rmListOfTypeFa)
                    {
                        subFaBelIds.AddRange(rmKosten.SubAuftrage.Values.Select(p => p.FaBelId));
                    }
                    subFaBelIds = subFaBelIds.Distinct().ToList();
                    subFaBelIds.ForEach(InitAuftragZusatzkosten);
                }

                // The key has the form Artikel::Auspraegung::Charge, the same format that
                // AddManuelleChargenkostenFromZusatzkosten builds.
                var belegeCharge = rmList.Select(y => string.Join("::", y.Artikelnummer, y.AuspraegungId, y.Charge)).Distinct().ToList();
                var chargenkostenBelegList = new List<BelegeZusatzkostenChargenItem>();
                // Extra costs come from two kinds of Beleg, goods receipts and delivery notes, for
                // the same batch keys.
                chargenkostenBelegList.AddRange(ChargenkostenData.GetBelegeChargenkosten(_man, belegeCharge, Erfassungsart.Wareneingangsbeleg));
                chargenkostenBelegList.AddRange(ChargenkostenData.GetBelegeChargenkosten(_man, belegeCharge, Erfassungsart.Lieferschein));

                chargenkostenBelegList = chargenkostenBelegList
                    .OrderBy(p => p.Artikelnummer)
                    .ThenBy(p => p.AuspraegungID)
                    .ThenBy(p => p.Charge)
                    .ToList();

                if (chargenkostenBelegList.Any())
                    TraceLog.LogVerbose($"Zusatzkosten für FA '{belId}' - {chargenkostenBelegList.Count}x Zusatzkosten aus Einkaufs- und Verkaufsbelegen vorhanden.");
                else
                    TraceLog.LogVerbose($"Zusatzkosten für FA '{belId}' - {chargenkostenBelegList.Count}x Zusatzkosten aus Einkaufs- und Verkaufsbelegen vorhanden.");

                //abrechnen der zusatzkosten
                if (chargenkostenBelegList.Any())
                {
                    //abrechnung reset vorher
                    foreach (var chargenkostenBelegItem in chargenkostenBelegList)
                    {
                        var filteredRmList = rmList.Where(p =>
                                p.Artikelnummer == chargenkostenBelegItem.Artikelnummer
                                && p.AuspraegungId == chargenkostenBelegItem.AuspraegungID
                                && p.Charge == chargenkostenBelegItem.Charge).ToList();

                        foreach (var rmKosten in filteredRmList)
                        {
                            if (rmKosten.Zusatzkosten != null
                                || rmKosten.ZusatzkostenPro1 != null)
                            {
                                rmKosten.Zusatzkosten = null;
                                rmKosten.ZusatzkostenPro1 = null;
                                rmKosten.ZusatzkostenGesamt = null;
                            }
                        }
                    }

                    // zusatzkosten abrechnung
                    foreach (var chargenkostenBelegItem in chargenkostenBelegList)
                    {
                        var filteredRmList = rmList.Where(p =>
                                p.Artikelnummer == chargenkostenBelegItem.Artikelnummer
                                && p.AuspraegungId == chargenkostenBelegItem.AuspraegungID
                                && p.Charge == chargenkostenBelegItem.Charge)
                            .ToList();

                        // Counts the quantity already charged for this Beleg item. It is checked
                        // before each feedback, so the feedback that crosses MengeCharge still
                        // gets its full share. Example: MengeCharge 100, feedbacks of 60 and 60:
                        // both are charged, and a third is skipped.
                        decimal verrechneteFertigungsmenge = 0;
                        foreach (var rmKosten in filteredRmList)
                        {
                            if (verrechneteFertigungsmenge >= chargenkostenBelegItem.MengeCharge)
                                break;

                            // Example: Menge 60, MengeCharge 100, KostenBetragEwCharge 50 gives
                            // anteil 0.6, a total share of 30 and 0.5 per unit. When MengeCharge
                            // is 0, the break above fires first because 0 >= 0, so this line is
                            // not reached.
                            var anteil = rmKosten.Menge / chargenkostenBelegItem.MengeCharge;
                            if (anteil > 1)
                                anteil = 1;

                            var zusatzkostenGesamtCharge = chargenkostenBelegItem.KostenBetragEwCharge * anteil;

                            double zusatzkostenPro1OneCharge = 0;
                            if (chargenkostenBelegItem.MengeCharge != 0)
                                zusatzkostenPro1OneCharge = (double)chargenkostenBelegItem.KostenBetragEwCharge / (double)chargenkostenBelegItem.MengeCharge;

                            verrechneteFertigungsmenge += rmKosten.Menge;

                            // The per-unit amount is added to both Zusatzkosten (decimal) and
                            // ZusatzkostenPro1 (double), and the quantity share goes into
                            // ZusatzkostenGesamt. Zero amounts leave a null value null.
                            if (zusatzkostenPro1OneCharge != 0)
                                rmKosten.Zusatzkosten = (rmKosten.Zusatzkosten == null ? 0 : rmKosten.Zusatzkosten) + (decimal)zusatzkostenPro1OneCharge;
                            if (zusatzkostenPro1OneCharge != 0)
                                rmKosten.ZusatzkostenPro1 = (rmKosten.ZusatzkostenPro1 == null ? 0 : rmKosten.ZusatzkostenPro1) + zusatzkostenPro1OneCharge;
                            if (zusatzkostenGesamtCharge != 0)
                                rmKosten.ZusatzkostenGesamt = (rmKosten.ZusatzkostenGesamt == null ? 0 : rmKosten.ZusatzkostenGesamt) + zusatzkostenGesamtCharge;

                            // Records which Beleg item added to this feedback, once per matching
                            // item.
                            rmKosten.ZusatzkostenBelege.Add(chargenkostenBelegItem);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Logged into Errors and not rethrown. Because the guard set is already filled,
                // this order is not processed again.
                TraceLog.LogException(e);
                belnetor.OfficeLine.Integration.BasicFunctions.LogError(e, Errors);
            }
        }

        public int CalculateAuftrage(bool silent)
        {
            ApplicationStateInfo licenceError = new ApplicationStateInfo();
            // Without a valid license nothing is calculated, the license errors are copied into
            // Errors, and 0 is returned.
            if (!SecurityHelper.LicValid(_man, licenceError, "Chargenkosten", SecurityParameter.SecurityApps.Chargenkosten))
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogError(licenceError.GetDescriptionSummary());
                licenceError.CopyTo(Errors);
                return 0;
            }

            // Both sets are new on each call, so within one run each batch key takes the costs of
            // the first finished-goods feedback that reaches it, and each order is synced once.
            var chargenCalculated = new HashSet<string>();
            var auftrageCalculatedToSynchChargen = new HashSet<int>();

            var ret = 0;
            foreach (AuftragKosten auftragKosten in AuftraegeKosten.Values)
            {
                // The return value is the sum of the Calculate results of all loaded roots.
                ret += auftragKosten.Calculate(_man, _calculated);
                // Syncing follows directly after each root's calculation, so the batch items take
                // values from the freshly calculated tree.
                SynchWithChargenCacheIntern(auftragKosten, chargenCalculated, auftrageCalculatedToSynchChargen);
            }

            return ret;
        }

        private void SaveAuftragSpecificCalculations(AuftragKosten auftragKosten, HashSet<int> auftrageToSave)
        {
            // This guard and the recursion below save sub-orders before their parent, and each
            // order only once per SaveCalculations call.
            if (auftrageToSave.Contains(auftragKosten.FaBelId))
                return;
            auftrageToSave.Add(auftragKosten.FaBelId);

            var rmKostenToCorrectRecursive = auftragKosten.RmKosten.Where(x => x.SubAuftrage.Any()).ToList();
            foreach (var rmKosten in rmKostenToCorrectRecursive)
            {
                foreach (var subFaToCorrect in rmKosten.SubAuftrage.Values)
                    SaveAuftragSpecificCalculations(subFaToCorrect, auftrageToSave);
            }

            //fm
            var fmRmKosten = auftragKosten.RmKosten.FirstOrDefault(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung);
            // Only the first finished-goods feedback is used for the article price update.
            if (fmRmKosten != null)
            {
                // The Mandant's PPS costing basis is cast to the module's enum so it can be
                // compared with the configured price mode.
                ChargenkostenEnum.PpsKostenberechnungBasis pps = (belnetor.Sage100.Wawi.Chargenkosten.Configuration.ChargenkostenEnum.PpsKostenberechnungBasis)_man.PropertyManager.PropertiesAllUsers.PpsKostenberechnungsBasis;

                // The average purchase price is recalculated only when both the Mandant and the
                // config use MittlererEk. If only the config uses it, neither branch runs.
                if (pps == belnetor.Sage100.Wawi.Chargenkosten.Configuration.ChargenkostenEnum.PpsKostenberechnungBasis.MittlererEk
                    && _config.ChargenBerechnungPreis == ChargenkostenEnum.ChargenBerechnungPreis.MittlererEk)
                {
                    decimal kostenAlle = auftragKosten.KostenGesamt.GetValueOrDefault(); // KostenGesamt - enthält neue preise incl. zusatzkosten

                    // The date passed is one day before the earliest feedback start, together with
                    // the total quantity produced and the total costs of the order.
                    MittlererEKBerechnung.Calculate(_man, fmRmKosten.Artikelnummer, fmRmKosten.AuspraegungId, fmRmKosten.MinDatumStart.AddDays(-1), auftragKosten.TotalMengeProduced, kostenAlle, false, false);
                }
                else if (_config.ChargenBerechnungPreis != ChargenkostenEnum.ChargenBerechnungPreis.MittlererEk)
                {
                    ChargeData.UpdateBerechnungPreisElbelorArtikelVarianten(_man, fmRmKosten.Artikelnummer, fmRmKosten.AuspraegungId, auftragKosten.EinzelPreis, _config.ChargenBerechnungPreis);
                }
            }

            // Runs for every order visited, whatever happened in the price branches above.
            AuftragKostenData.UpdateAuftragFertigungPreise(_man, auftragKosten, _chargenkostenCacheProv, _config.UpdateLagerbuchungPps, _config.UpdateLagerbestaendePps);
        }

        public void SaveCalculations(bool silent)
        {
            ApplicationStateInfo licenceError = new ApplicationStateInfo();
            // Same license gate as CalculateAuftrage. On failure nothing is written.
            if (!SecurityHelper.LicValid(_man, licenceError, "Chargenkosten", SecurityParameter.SecurityApps.Chargenkosten))
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogError(licenceError.GetDescriptionSummary());
                licenceError.CopyTo(Errors);
                return;
            }

            // In the mode BerechnungOhne no prices are saved at all.
            if (_config.BerechnungsmodusPps == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
            {
                return;
            }

            //das hier sind die direkt produzierten FMs
            TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsFM);

            var auftrageToSave = new HashSet<int>();
            // Only roots are iterated here; sub-orders are reached through the recursion in
            // SaveAuftragSpecificCalculations.
            foreach (var auftragKosten in AuftraegeKosten.Values)
                SaveAuftragSpecificCalculations(auftragKosten, auftrageToSave);

            //das sind die MABuchungen der FMs zu den aufträgen (vorwärts)
            //und alle MAs (also auch von oder für unter/übergeordneten fa) der FMs
            TraceLog.LogVerbose(Resources.StatusUpdatePreisePpsMA);
            // Only root FaBelIds are passed on. With no loaded orders, an empty array is passed.
            var bel = AuftraegeKosten.Any() ? AuftraegeKosten.Values.Select(c => c.FaBelId) : new List<int>();
            AuftragKostenData.UpdatePreiseMaRueckmeldungen(_man, bel.ToArray());
        }

        public void CalcPreisePpsMaterial(Rueckmeldung rm)
        {
            if (_config.BerechnungsmodusPps == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
            {
                return;
            }

            if (rm.Menge == 0)
                return;

            // Reads the price that HandlePpsDelete stored for this feedback. The temporary data is
            // deleted right away, so it is used at most once.
            decimal einzelPreis = ChargeData.GetTempPpsEinzelPreis(_man, rm);
            ChargeData.DeleteTempPpsData(_man);

            // The feedback is repriced only if its current EinzelpreisIst still equals the stored
            // price or, when none was stored, the default resource price. Otherwise it is left as
            // it is.
            if (einzelPreis == 0)
            {
                if (rm.EinzelpreisIst != Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_man, rm.RueckmeldungTyp, rm.Artikelnummer, 0, rm.AuspraegungsHandle))
                    return;
            }
            else
            {
                if (rm.EinzelpreisIst != einzelPreis)
                    return;
            }

            decimal auspraegungCalculatedMenge = 0;
            decimal auspraegungCalculatedGesamtPreis = 0;
            var preisChanged = false;

            //lpos chargenweise für neueinzelpreise durchgehen
            if (rm.Lagerplaetze != null)
            {
                foreach (LagerPosition lpos in rm.Lagerplaetze)
                {
                    // A missing batch collection is replaced by an empty one on the position
                    // itself, which is a visible side effect on rm.
                    if (lpos.ChargenCollection == null) lpos.ChargenCollection = new ChargenEintragCollection();
                    foreach (ChargenEintrag chargenEintrag in lpos.ChargenCollection)
                    {
                        ChargenKostenItem chargenKostenItem = ChargenKostenData.Get(_man, rm.Artikelnummer,
                            rm.AuspraegungsHandle, chargenEintrag.Charge);

                        // From here einzelPreis holds a line total, price times quantity, not a
                        // unit price.
                        einzelPreis = chargenKostenItem != null ? chargenKostenItem.Preis.GetValueOrDefault() * chargenEintrag.Menge : 0;

                        // A single batch without a price, or with zero quantity, stops the method
                        // and leaves rm unchanged.
                        if (einzelPreis == 0) //wenn einer eintrag keinen preis hat
                            return;
                        auspraegungCalculatedMenge += chargenEintrag.Menge;
                        auspraegungCalculatedGesamtPreis += einzelPreis;

                        preisChanged = true;
                    }
                }
            }

            if (preisChanged)
            {
                // Quantity-weighted average. Example: 10 units at 2.5 and 30 units at 3.0 give 25
                // + 90 = 115, divided by 40 = 2.875. Every counted entry has a non-zero quantity.
                rm.EinzelpreisIst = auspraegungCalculatedGesamtPreis / auspraegungCalculatedMenge;
                rm.GesamtpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(rm.Menge, rm.EinzelpreisIst);
            }
        }

        public void HandlePpsDelete(Rueckmeldung rm)
        {
            if (_config.BerechnungsmodusPps == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
            {
                return;
            }

            // Only material feedbacks and finished-goods feedbacks have their price kept for
            // CalcPreisePpsMaterial.
            if (rm.RueckmeldungTyp != (int)ChargenkostenEnum.RueckmeldungsTyp.Material && rm.RueckmeldungTyp != (int)ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung)
                return;

            ChargeData.SaveTempPpsData(_man, rm.RueckmeldungsHandle, rm.EinzelpreisIst);
        }

        /// <summary>
        /// The guard set ensures each order is synced once per run, and sub-orders are synced
        /// before the parent's own finished-goods feedbacks.
        /// </summary>
        void SynchWithChargenCacheIntern(AuftragKosten auftragKosten, HashSet<string> chargenCalculated, HashSet<int> auftrageCalculatedToSynchChargen)
        {
            if (auftrageCalculatedToSynchChargen.Contains(auftragKosten.FaBelId))
                return;
            auftrageCalculatedToSynchChargen.Add(auftragKosten.FaBelId);

            // Keeps finished-goods feedbacks and any feedback that leads into sub-orders. Only the
            // finished-goods ones update batch items here.
            var rmKostenToCorrectRecursive = auftragKosten.RmKosten.Where(p => p.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung || p.SubAuftrage.Any()).ToList();
            foreach (var rmKosten in rmKostenToCorrectRecursive)
            {
                foreach (var subFaToCorrect in rmKosten.SubAuftrage.Values)
                {
                    SynchWithChargenCacheIntern(subFaToCorrect, chargenCalculated, auftrageCalculatedToSynchChargen);
                }

                if (rmKosten.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung)
                {
                    if (!string.IsNullOrEmpty(rmKosten.Charge) && !string.IsNullOrEmpty(rmKosten.Artikelnummer))
                    {
                        ChargenKostenItem chargeKosten = _chargenkostenCacheProv.GetChargeKosten(rmKosten.Artikelnummer, rmKosten.AuspraegungId, rmKosten.Charge);

                        if (chargeKosten == null)
                        {
                            // Batches that the cache provider does not return are skipped without
                            // an error.
                            continue;
                        }

                        var chargenCalcKey = ChargenKostenItem.CollectionKey(rmKosten.Artikelnummer, rmKosten.AuspraegungId, rmKosten.Charge);

                        if (!chargenCalculated.Contains(chargenCalcKey))
                        {
                            rmKosten.CopyTo(chargeKosten, true);

                            // The price falls back to the feedback's Preis when the feedback has
                            // no total costs.
                            chargeKosten.Preis = rmKosten.KostenGesamt;
                            if (rmKosten.KostenGesamt.GetValueOrDefault() == 0)
                                chargeKosten.Preis = rmKosten.Preis; //wenn jam auftrag ohne kalkulation - haben die fms keine gesamtkosten ansich, sondern haben nur preise in richtung pps

                            // Manual costs are added after the price is set, because they may
                            // raise KostenGesamt and Preis on the batch item.
                            AddManuelleChargenkostenFromZusatzkosten(chargeKosten, rmKosten.Menge);

                            chargeKosten.Fertigungsmenge = rmKosten.Menge;

                            // The manual flag is set only for a positive KostenDifferenz; zero,
                            // negative and null clear it.
                            chargeKosten.IstKostenManuell = (chargeKosten.KostenDifferenz.GetValueOrDefault() > 0);

                            // Store and sales prices are calculated last, so that they use all the
                            // values set above.
                            chargeKosten.PreisLager = chargeKosten.CalculateKosten(
                                BerechnungConfigData.GetConfig(_man,
                                    ChargenkostenEnum.BerechnungConfigMode.Lager));
                            chargeKosten.PreisVk = chargeKosten.CalculateKosten(
                                BerechnungConfigData.GetConfig(_man,
                                    ChargenkostenEnum.BerechnungConfigMode.Verkauf));

                            chargenCalculated.Add(chargenCalcKey);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds order-related manual batch costs to the batch item, as a per-unit amount on
        /// KostenManuell and as the share for fertigungsmenge1 on KostenManuellGesamt.
        /// </summary>
        void AddManuelleChargenkostenFromZusatzkosten(ChargenKostenItem chargeKosten, decimal fertigungsmenge1)
        {
            try
            {
                // Manual total is rebuilt from scratch on each call. KostenManuell is not reset:
                // the caller's CopyTo has just set it to the order's manual cost per unit.
                if (chargeKosten.KostenManuellGesamt != null)
                    chargeKosten.KostenManuellGesamt = null;

                //hier sind alle relevanten chargenkosten-daten um die manuell-kosten zu korrigieren
                var chargenkostenDataList = ChargenKostenDataItemData.GetList(_man, chargeKosten.Artikel, chargeKosten.AuspraegungId, chargeKosten.Charge);

                if (chargenkostenDataList.Any())
                {
                    //die ab-charge-menge für die FA und WE belege ermitteln
                    string chargenKey = string.Join("::", chargeKosten.Artikel, chargeKosten.AuspraegungId, chargeKosten.Charge);

                    // The batch's total quantity is taken as its finished-goods quantity plus its
                    // goods-receipt quantity.
                    decimal mengeFm = RmKostenData.GetFertigmeldungenChargenmenge(_man, new List<string>() { chargenKey });
                    decimal mengeWe = RmKostenData.GetWareneingangsBelegeChargenmenge(_man, new List<string>() { chargenKey });

                    decimal mengeCharge = mengeFm + mengeWe;

                    decimal differenzPreis = 0;
                    double posPreisChange = 0;

                    // Entries with a zero or null Betrag are skipped, and only order-related
                    // entries are applied.
                    foreach (var chargenkostenDataItem in chargenkostenDataList.Where(c => c.Betrag.GetValueOrDefault() != 0))
                    {
                        if (chargenkostenDataItem.Zuordnungsart ==
                            (int)ChargenkostenEnum.ChargenKostenZuordnungArt.Auftragsbezogen)
                        {
                            if (mengeCharge != 0)
                            {
                                // Example: fertigungsmenge1 40, mengeCharge 100, GesamtBetrag 200
                                // gives anteil 0.4, differenzPreis 80, and posPreisChange 2.0 per
                                // unit.
                                decimal anteil = fertigungsmenge1 / mengeCharge;
                                if (anteil > 1)
                                    anteil = 1;

                                differenzPreis = chargenkostenDataItem.GesamtBetrag.GetValueOrDefault() * anteil;
                                posPreisChange = ((double)chargenkostenDataItem.GesamtBetrag.GetValueOrDefault() /
                                                  (double)mengeCharge);
                            }

                            // Per-unit changes below 0.0001 in absolute value are ignored unless
                            // the total share is non-zero.
                            if (differenzPreis != 0 || Math.Abs(posPreisChange) >= 0.0001)
                            {
                                chargeKosten.KostenManuell = (chargeKosten.KostenManuell == null ? 0 : chargeKosten.KostenManuell) + (decimal)posPreisChange;
                                chargeKosten.KostenManuellGesamt = (chargeKosten.KostenManuellGesamt == null ? 0 : chargeKosten.KostenManuellGesamt) + differenzPreis;

                                BerechnungConfig config = new BerechnungConfig();
                                if (config.FactorMan != 0)
                                {
                                    // When FactorMan is non-zero, the per-unit amount is also
                                    // added to KostenGesamt and Preis.
                                    chargeKosten.KostenGesamt = (chargeKosten.KostenGesamt == null ? 0 : chargeKosten.KostenGesamt) + (decimal)posPreisChange;
                                    chargeKosten.Preis = (chargeKosten.Preis == null ? 0 : chargeKosten.Preis) + (decimal)posPreisChange;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                // Unlike the other methods, this one rethrows, so the exception passes through
                // SynchWithChargenCacheIntern and out of CalculateAuftrage to its caller.
                throw;
            }
        }
    }
}
