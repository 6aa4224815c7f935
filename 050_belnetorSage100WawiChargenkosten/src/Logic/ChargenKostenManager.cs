/*
 * Recalculates batch (Charge) costs for one client and carries the results into production orders,
 * sales documents and stock. ChargenKostenManager owns a cached cost provider and an
 * AuftragKostenManager that shares the same cache and config. Orders are first loaded and
 * calculated through CalculateFa, a production feedback or a manual price change. Execute then
 * takes the cache's dirty items, saves them, updates sales references, books stock corrections and
 * clears the cache. Execute and SetKostenManuell collect failures in Errors instead of throwing,
 * so callers check NumberOfErrors afterwards. RecalcKostenPps runs this sequence for a whole list
 * of production orders.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
using belnetor.Sage100.Wawi.Chargenkosten.Properties;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    public class ChargenKostenManager
    {
        private readonly Mandant _man;
        private Message _message;
        /// <summary>
        /// Not readonly because Clear replaces it with a fresh instance built from the same config
        /// and cache.
        /// </summary>
        private AuftragKostenManager _ppsKostenMgr;
        /// <summary>
        /// Shared with _ppsKostenMgr, so costs changed by order calculations show up in
        /// GetDirtyKosten during Execute.
        /// </summary>
        private readonly ChargeKostenCachedProvider _chargenkostenCacheProv;
        private readonly KostenConfig _config;
        /// <summary>
        /// Created lazily and never emptied by Clear, so errors pile up across calls on the same
        /// instance.
        /// </summary>
        private ApplicationStateInfo _errors;

        public ChargenKostenManager(Mandant man)
        {
            _man = man ?? throw new ArgumentNullException("man");
            _config = new KostenConfig(_man);
            _chargenkostenCacheProv = new ChargeKostenCachedProvider(_man);
            _ppsKostenMgr = new AuftragKostenManager(_man, _config, _chargenkostenCacheProv);
        }


        public AuftragKostenManager PpsKostenManager
        {
            get { return _ppsKostenMgr; }
        }

        public Message Message
        {
            get { return _message ?? (_message = new Message()); }
            set { _message = value; }
        }

        public ApplicationStateInfo Errors
        {
            get { return _errors ?? (_errors = new ApplicationStateInfo()); }
            set { _errors = value; }
        }

        /// <summary>
        /// One manager handles every order, so all calculations build up in its shared cache and a
        /// single Execute saves them at the end. A returned count is always the full list length,
        /// because any calculation error throws instead of returning.
        /// </summary>
        public static int RecalcKostenPps(Mandant man, RecalcOptions recalcOptions, bool silent)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (recalcOptions == null) throw new ArgumentNullException("recalcOptions");

            try
            {

                var counter = 0;
                var calculator = new ChargenKostenManager(man);
                var fas = ChargenKostenData.GetFerigungsauftraegeList(man, recalcOptions);
                foreach (var faBelId in fas)
                {
                    counter++;
                    TraceLog.LogVerbose(string.Format("Counter {0} / {1} (FA: {2})",
                        counter, fas.Count, faBelId));
                    Debug.Print(string.Format("Counter {0} / {1}", counter, fas.Count));
                    calculator.CalculateFa(faBelId);
                    // Stops at the first failing order; nothing has been saved yet, because
                    // Execute has not run.
                    if (calculator.Errors.NumberOfErrors > 0)
                    {
                        TraceLog.LogError(string.Format(Resources.ErrKalkFA_X01_X1,
                            faBelId, calculator.Errors.GetDescriptionSummary()));
                        break;
                    }
                }
                // Execute runs only when every order calculated cleanly; otherwise the thrown
                // exception is logged by the catch below and rethrown.
                if (calculator.Errors.NumberOfErrors == 0)
                    calculator.Execute(silent);
                else
                    throw new Exception("Fehler: " + calculator.Errors.GetDescriptionSummary());
                // Also releases cached state when Execute returned early without clearing, such as
                // after a failed license check.
                calculator.Clear();
                return counter;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Drops all cached costs and loaded orders so the next calculation starts empty; the new
        /// order manager receives the same config and cache instances.
        /// </summary>
        public void Clear()
        {
            _chargenkostenCacheProv.ResetCache();
            _ppsKostenMgr = new AuftragKostenManager(_man, _config, _chargenkostenCacheProv);
        }

        public ChargenKostenItem GetChargeKosten(string artikel, int auspraegungId, string charge)
        {
            return _chargenkostenCacheProv.GetChargeKosten(artikel, auspraegungId, charge);
        }

        /// <summary>
        /// With reset false the item is marked manual, and the method returns early when the price
        /// is unchanged, with null treated as 0. With reset true the manual flag is cleared and the
        /// stored difference is removed. Exceptions are logged into Errors, not thrown.
        /// </summary>
        public void SetKostenManuell(ChargenKostenItem kosten, bool reset, bool silent)
        {
            try
            {
                Message.DoStatusSet(Resources.StatusSaveCalculations);
                kosten.IstKostenManuell = (!reset);
                if (reset == false)
                {
                    if (kosten.Preis.GetValueOrDefault() == kosten.PreisOld.GetValueOrDefault()) return;
                }

                // The production branch applies only to items that belong to a production order
                // while PPS calculation is enabled; all others take the price directly.
                if (kosten.FaBelId > 0 && _config.BerechnungsmodusPps != ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
                {
                    // The difference is measured against the price before any earlier manual
                    // change: Preis 12, PreisOld 10, KostenDifferenz 1 gives 12 - (10 - 1) = 3.
                    if (reset)
                        kosten.KostenDifferenz = 0;
                    else
                        kosten.KostenDifferenz = (kosten.Preis.GetValueOrDefault() - (kosten.PreisOld.GetValueOrDefault() - kosten.KostenDifferenz.GetValueOrDefault()));
                    var auftragBeendet = false; 
                    ChargenKostenData.Update(_man, kosten, true);
                    // The difference is posted as a feedback on the order; if that order had to be
                    // reactivated and ending it again succeeds, the method returns without
                    // reloading the order or calling Execute.
                    HandleKostenPreisManuellPps(kosten, _config.DifferenzKostenLieferantPps, ref auftragBeendet);
                    if (auftragBeendet) return;
                    // Reloads the order so the recalculation in Execute includes the new
                    // difference.
                    _ppsKostenMgr.InitAuftrag(kosten.FaBelId.GetValueOrDefault());
                }
                else
                {
                    if (reset)
                    {
                        // Reset removes the manual part: Preis 12 with KostenDifferenz 3 becomes
                        // 9.
                        kosten.Preis = kosten.Preis.GetValueOrDefault() - kosten.KostenDifferenz.GetValueOrDefault();
                        kosten.KostenDifferenz = 0;
                    }
                    else
                        kosten.KostenDifferenz = (kosten.Preis.GetValueOrDefault() - (kosten.PreisOld.GetValueOrDefault() - kosten.KostenDifferenz.GetValueOrDefault()));
                    // Without production calculation, the storage and sales prices follow the
                    // manual price one to one.
                    kosten.PreisLager = kosten.Preis.GetValueOrDefault();
                    kosten.PreisVk = kosten.Preis.GetValueOrDefault();
                    ChargenKostenData.Update(_man, kosten, true);
                }
                Execute(silent);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors);
            }
            finally
            {
                Message.DoStatusReset();
            }
        }

        /// <summary>
        /// Only finished, mixed-material and delivery feedbacks are handled; every other type, and
        /// any feedback while PPS calculation is off, is ignored.
        /// </summary>
        public void CalcPreisePpsRueckmeldung(Rueckmeldung rm)
        {
            if (_config.BerechnungsmodusPps == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
                return;
            switch (rm.RueckmeldungTyp)
            {
                case RueckmeldungForm.Fertigmeldung:
                case RueckmeldungForm.Gemischtes_Material:
                    _ppsKostenMgr.CalcPreisePpsMaterial(rm);
                    return;

                case RueckmeldungForm.Ablieferung:
                    // A delivery triggers a full order calculation and save only when configured
                    // and the good quantity is non-zero; errors are copied into the feedback so
                    // its caller sees them.
                    if (_config.CalculateAuftragByFertigmeldung == false)
                        return;
                    if (rm.MengeGut == 0)
                        return;
                    CalculateFa(rm.BelegHandle);
                    Execute(true); // save actual calulations in DB and update Stock
                    if (Errors.NumberOfErrors > 0)
                        Errors.CopyTo(rm.Errors);
                    return;
            }

        }

        /// <summary>
        /// Loads one order into the order cost manager and calculates it; results stay in the cache
        /// and nothing is persisted until Execute.
        /// </summary>
        public void CalculateFa(int faBelId)
        {
            if (_config.BerechnungsmodusPps == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
                return;

            TraceLog.LogVerbose(string.Format(Resources.StatusKalkuliereFA_X0, faBelId));
            Message.DoStatusSet(string.Format(Resources.StatusKalkuliereFA_X0, faBelId));
            _ppsKostenMgr.InitAuftrag(faBelId);

            int result = _ppsKostenMgr.CalculateAuftrage(true);

            TraceLog.LogVerbose("Es wurden " + result + " Aufträge für FA '" + faBelId + "' kalkuliert.");

        }

        /// <summary>
        /// Runs in a fixed order: license check, order recalculation and save, sales update, stock
        /// correction, reset of the changed flags, then Clear. Exceptions go to Errors; the status
        /// text is always reset.
        /// </summary>
        public void Execute(bool silent)
        {
            try
            {
                // check license:
                IList<ChargenKostenItem> kosten;
                ApplicationStateInfo appStateActive = new ApplicationStateInfo();
                // On license failure nothing is saved and the cache is kept.
                if (!SecurityHelper.LicValid(_man, appStateActive, "Chargenkosten", SecurityParameter.SecurityApps.Chargenkosten))
                {
                    var text = appStateActive.GetDescriptionSummary();
                    TraceLog.LogError(text);
                    appStateActive.CopyTo(Errors);
                    return;
                }

                // Calculate PPS:
                kosten = _chargenkostenCacheProv.GetDirtyKosten().ToList();
                // Collected before the order step so InitAuftraegeForChargenKosten can find the
                // orders that use these batches.
                TraceLog.LogVerbose("Es sind " + kosten.Count + " geänderte Chargenkosten zur Neuberechnung für PPS/VK/Lager vorhanden.");

                if (_config.BerechnungsmodusPps != ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
                {
                    _ppsKostenMgr.InitAuftraegeForChargenKosten(kosten);
                    _ppsKostenMgr.CalculateAuftrage(true);
                    // Read again because order calculation can mark more items dirty; this later
                    // list is saved and passed on to sales. With PPS off, sales receives the first
                    // list.
                    kosten = _chargenkostenCacheProv.GetDirtyKosten().ToList();

                    // save PPS:
                    ChargenKostenData.Update(_man, kosten, true);
                    TraceLog.LogVerbose("Es wurden " + kosten.Count + " Chargenkosten geändert (PPS).");
                    _ppsKostenMgr.SaveCalculations(true);
                }

                // update VK:
                if (_config.BerechnungModusVk != ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
                {
                    Message.DoStatusSet(Resources.StatusUpdatePreiseVK);
                    TraceLog.LogVerbose(Resources.StatusUpdatePreiseVK);
                    // Runs even when no PPS step happened, using the dirty list from the cache.
                    var count = BelegKostenData.UpdateChargenVerweiseVerkauf(_man, kosten);
                    TraceLog.LogVerbose("Es wurden " + count + " Chargenkosten geändert (Verkauf).");
                }

                // update Storage:
                if (_config.LagerkorrekturenDurchZugangEntnahme)
                {
                    Message.DoStatusSet(Resources.StatusUpdateLager);
                    ProcessChangedChargeLagerBestand();
                }

                // Must come after the stock step, because ProcessChangedChargeLagerBestand reads
                // the changed items from the database; resetting first would leave it nothing to
                // book.
                ChargenKostenData.ResetIstKostenGeaendert(_man);
                Clear();

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors);
            }
            finally
            {
                Message.DoStatusReset();
            }
        }

        /// <summary>
        /// An empty supplier throws ArgumentException, which SetKostenManuell logs after it has
        /// already written the item to the database. A finished order is reactivated so the
        /// feedback can be saved, then ended again in finally even when Save throws.
        /// </summary>
        private void HandleKostenPreisManuellPps(ChargenKostenItem kosten, string lieferant, ref bool auftragBeendet)
        {
            if (string.IsNullOrEmpty(lieferant))
                throw new ArgumentException(Resources.ErrNoLieferantDifferenzRM);

            Message.DoStatusSet(Resources.StatusUpdateManuell);
            var rm = AuftragKostenData.GetDifferenzRueckmeldung(_man, kosten, _config.DifferenzKostenLieferantPps);
            var belege = new Beleg(_man);
            var hasReactivate = false;

            belege.Load(rm.BelegHandle);
            if (belege.IstBeendet)
            {
                belege.Reaktivieren(false, false, false);
                hasReactivate = true;
            }

            try
            {
                rm.Save(true, true, false);
            }
            finally
            {
                // if job was reactivated again -> end Job (again):
                if (hasReactivate)
                    auftragBeendet = belege.BelegBeenden(belege.BelegHandle, _man, false);
            }
        }

        /// <summary>
        /// For each changed item, reads its current stock and builds removal bookings ("EM") for
        /// it, then addition bookings ("ZM") at the new price. All of these are saved in one new
        /// job.
        /// </summary>
        private void ProcessChangedChargeLagerBestand()
        {
            List<ChargenKostenItem> kosten = ChargenKostenData.GetChargenKostenGeandert(_man);
            List<belnetorLagerplatzBuchung> bw = new List<belnetorLagerplatzBuchung>();
            // Passed to every GetLagerbuchungen call as a shared per-article lookup for this run.
            Dictionary<string, ArtikelHelperOL> artikelDict = new Dictionary<string, ArtikelHelperOL>();
            foreach (ChargenKostenItem kost in kosten)
            {
                var lagerBem = LagerData.GetLagerBestaende(_man, kost.Artikel, kost.AuspraegungId, kost.Charge);
                bw.AddRange(LagerData.GetLagerbuchungen(_man, lagerBem, artikelDict, "EM"));
                // Removal bookings were built against the existing stock records; the handles are
                // cleared only before the additions are built.
                lagerBem.ForEach((p => p.BestandsHandle = 0));
                var zuBuchungen = LagerData.GetLagerbuchungen(_man, lagerBem, artikelDict, "ZM");
                foreach (var buchung in zuBuchungen)
                {
                    // Price 2.50 with MengeBasis 4 gives Einstandspreis 10.00 and MittlererEKPreis
                    // 2.50.
                    buchung.Einstandspreis = kost.Preis.GetValueOrDefault() * buchung.MengeBasis;
                    buchung.MittlererEKPreis = kost.Preis.GetValueOrDefault();
                }
                bw.AddRange(zuBuchungen);
            }
            var countAdd = 0;
            var countDel = 0;
            var errors = new ApplicationStateInfo();
            // A job is created and saved on every call, even when the booking list is empty.
            LagerHelper.SaveBuchungen(_man, GetJob(), bw, errors, true, ref countAdd, ref countDel);

            // When errors are present the log shows them, not the warnings; both kinds are moved
            // into Errors.
            if (errors.Any())
            {
                if (errors.NumberOfErrors > 0)
                {
                    string text = "Fehler bei Lagerkorrekturen durch Zugang/Entnahme: " + errors.GetDescriptionSummary();
                    TraceLog.LogError(text);
                }
                else if (errors.NumberOfWarnings > 0)
                {
                    string text = "Warnungen bei Lagerkorrekturen durch Zugang/Entnahme: " + errors.GetDescriptionSummary();
                    TraceLog.LogWarning(text);
                }
                errors.MoveTo(Errors);
            }
        }

        /// <summary>
        /// Creates and saves a job whose handle comes from the client's counter, dated with the
        /// application date and year.
        /// </summary>
        private LagerJob GetJob()
        {
            LagerJob job = new LagerJob(_man, belnetor.OfficeLine.Integration.BasicFunctions.AppDate, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr);
            job.JobHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _man.Id);
            job.Erfassungsdatum = DateTime.Today;
            job.Benutzer = _man.Benutzer.Name;
            job.Standardtext = "Korrektur für Chargenkosten";
            job.Memo = job.Standardtext;
            job.SaveJob();
            return job;
        }
    }
}
