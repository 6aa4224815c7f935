/*
 * Keeps one working set of production-order documents and the handles of the orders this instance
 * reopened, so finished orders can be reactivated for feedback postings and closed again
 * afterwards. GetFaBeleg loads orders through FertigungsAuftragProvider and flattens each order
 * and its nested sub-orders into FaBelege. ReactivateIfRequired reopens finished orders at most
 * once and records their handles. BeendenReactivated closes exactly the recorded orders. The
 * Prepare methods reactivate, load and build a GesamtFm in that order, so BeendenReactivated
 * belongs after the feedback is posted, and Clear resets both lists for the next run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Ressourcenliste;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using belnetor.Sage100.Integration.Standort;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using System.Reflection;
using Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Integration.Pps
{
    public class FaBelegManager
    {
        /// <summary>
        /// Flat list of loaded orders together with their nested sub-orders. Lookups go by
        /// BelegHandle.
        /// </summary>
        public List<Beleg> FaBelege { get; private set;} = new List<Beleg>();
        /// <summary>
        /// Handles reactivated by this instance. This list decides which orders BeendenReactivated
        /// ends and stops a second reactivation.
        /// </summary>
        public List<int> ReactivatedFaBelegeIds { get; private set; } = new List<int>();

        /// <summary>
        /// Drops both lists without ending any reactivated order.
        /// </summary>
        public void Clear()
        {
            FaBelege.Clear();
            ReactivatedFaBelegeIds.Clear();
        }

        public void BeendenReactivated(Mandant man)
        {
            BeendenReactivated(man, false);
        }

        public void BeendenReactivated(Mandant man, bool mitUnterbaugruppen)
        {
            // ReactivateIfRequired adds every reactivated order to FaBelege, so each recorded
            // handle has a document here to end.
            foreach (var beleg in FaBelege.Where(b => ReactivatedFaBelegeIds.Contains(b.BelegHandle)))
            {
                // The first failure throws the error summary. Later orders are not ended, while
                // those already ended stay ended.
                if (!beleg.BelegBeenden(beleg.BelegHandle, man, mitUnterbaugruppen))
                    throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
            }
        }

        public Beleg GetFaBeleg(Mandant man, int belId)
        {
            return GetFaBeleg(man, belId, false);
        }

        public Beleg GetFaBeleg(Mandant man, int belId, bool mitUnterbaugruppen)
        {
            return GetFaBeleg(man, belId, mitUnterbaugruppen, false);
        }

        public Beleg GetFaBeleg(Mandant man, int belId, bool mitUnterbaugruppen, bool reloadIfExists)
        {
            // Because the list is flat, a sub-order loaded as part of its parent is found here
            // directly.
            var existing = FaBelege.FirstOrDefault(b => b.BelegHandle == belId);
            if (existing != null)
            {
                if (!reloadIfExists)
                    return existing;

                // A reload removes the order and its nested sub-orders but keeps their handles in
                // ReactivatedFaBelegeIds.
                RemoveFaBeleg(existing);
            }
            
            // A null result is not cached, so the next call tries the provider again.
            var fa = FertigungsAuftragProvider.Get(man, belId, mitUnterbaugruppen);
            if (fa != null)
                AddFaBeleg(fa);
            
            return fa;
        }
        
        public void ReactivateIfRequired(Mandant man, int belId)
        {
            ReactivateIfRequired(man, belId, false);
        }

        public void ReactivateIfRequired(Mandant man, int belId, bool mitUnterbaugruppen)
        {
            // A handle of zero means no order and is ignored.
            if (belId == 0) return;

            // An order already cached is returned as loaded, even if it was loaded without
            // sub-orders.
            var beleg = GetFaBeleg(man, belId, mitUnterbaugruppen);
            ReactivateIfRequired(man, beleg, mitUnterbaugruppen);
        }

        public void ReactivateIfRequired(Mandant man, Beleg beleg)
        {
            ReactivateIfRequired(man, beleg, false);
        }

        public void ReactivateIfRequired(Mandant man, Beleg beleg, bool mitUnterbaugruppen)
        {
            if (beleg == null) return;
            if (mitUnterbaugruppen)
            {
                // Sub-orders are handled before their parent.
                foreach (var unterbaugruppe in beleg.Belege)
                    ReactivateIfRequired(man, unterbaugruppe, mitUnterbaugruppen);
            }

            // Already reopened in this session, so it is not reactivated again.
            if (ReactivatedFaBelegeIds.Contains(beleg.BelegHandle)) 
                return;

            if (!beleg.IstBeendet)
                return;
            
            // On failure the handle is not recorded, and the error summary is thrown.
            if (!beleg.Reaktivieren(false, false, false))
                throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());

            ReactivatedFaBelegeIds.Add(beleg.BelegHandle);

            // Orders passed in directly are added here so BeendenReactivated can reach them.
            if (FaBelege.All(b => b.BelegHandle != beleg.BelegHandle))
                FaBelege.Add(beleg);
        }       

        /// <summary>
        /// mitUnterbaugruppen only configures the GesamtFm. Reactivation and loading here use the
        /// overloads that pass false.
        /// </summary>
        public GesamtFm PrepareGesamtRueckmeldung(Mandant man, int belId, decimal menge, bool mitUnterbaugruppen, bool mitFertigungsauftragBeenden)
        {
            try
            {
                ReactivateIfRequired(man, belId);
                var fa = GetFaBeleg(man, belId);

                var gesamtFm = CreateGesamtFm(man, mitUnterbaugruppen, mitFertigungsauftragBeenden);
                gesamtFm.Prepare(fa, menge, fa.ArtikelItem(man), fa.ArtikelVariant(man));

                TraceLog.LogVerbose($"Methode '{MethodBase.GetCurrentMethod().Name}': Gesamtfertigmeldung mit {gesamtFm.Rueckmeldungen.Count} Rückmeldungen erstellt.");
                return gesamtFm;
            }
            catch (Exception ex)
            {
                // Only the message is logged. The rethrow keeps the original exception and stack.
                TraceLog.LogError(ex.Message);
                throw;
            }
        }

        public GesamtFm PrepareGesamtRueckmeldungMaterialForFaBeenden(Mandant man, int belId, bool mitUnterbaugruppen)
        {
            return PrepareGesamtRueckmeldungMaterialForFaBeenden(man, belId, mitUnterbaugruppen, 
                new short[]{2, 7});
        }

        public GesamtFm PrepareGesamtRueckmeldungMaterialForFaBeenden(Mandant man, int belId, bool mitUnterbaugruppen, short[] acceptedRmTypes)
        {
            // The order is closed by default.
            return PrepareGesamtRueckmeldungMaterialForFaBeenden(man, belId, mitUnterbaugruppen, acceptedRmTypes, true);
        }

        public GesamtFm PrepareGesamtRueckmeldungMaterialForFaBeenden(Mandant man, int belId, bool mitUnterbaugruppen, short[] acceptedRmTypes, bool mitFertigungsauftragBeenden)
        {
            // Unlike PrepareGesamtRueckmeldung, a zero handle returns null instead of going on.
            if (belId == 0) return null;

            try
            {
                ReactivateIfRequired(man, belId);
                var fa = GetFaBeleg(man, belId);

                var gesamtFm = CreateGesamtFm(man, mitUnterbaugruppen, mitFertigungsauftragBeenden);

                // The EDIT material receipt mode is set before Prepare, so the preparation runs
                // with it.
                if (gesamtFm.Config.MaterialZugangArt != Rueckmeldung.MaterialZugangArten.EDIT)
                    gesamtFm.Config.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.EDIT;

                // A quantity of zero is passed, so only material feedback is prepared.
                gesamtFm.Prepare(fa, 0, fa.ArtikelItem(man), fa.ArtikelVariant(man));

                if (acceptedRmTypes != null)
                {
                    // ToList copies the matches first, so removing them does not change the
                    // collection while it is being enumerated. Null keeps every feedback entry,
                    // and an empty array removes all of them.
                    var removableRmEntities = gesamtFm.Rueckmeldungen.Select(r => r).Where(s => !acceptedRmTypes.Contains(s.RueckmeldungTyp)).ToList();
                    removableRmEntities.ForEach(r => gesamtFm.Rueckmeldungen.Remove(r));
                }

                TraceLog.LogVerbose($"Methode '{MethodBase.GetCurrentMethod().Name}': Gesamtfertigmeldung mit {gesamtFm.Rueckmeldungen.Count} Rückmeldungen erstellt.");
                return gesamtFm;
            }
            catch (Exception ex)
            {
                TraceLog.LogError(ex.Message);
                throw;
            }
        }

        private GesamtFm CreateGesamtFm(Mandant man, bool mitUnterbaugruppen, bool mitFertigungsauftragBeenden)
        {
            var gesamtFm = new GesamtFm(man, mitFertigungsauftragBeenden) { MitUnterbaugruppenFertigmelden = mitUnterbaugruppen };

            return gesamtFm;
        }

        /// <summary>
        /// Adds children before the parent. Entries already in the list are skipped.
        /// </summary>
        private void AddFaBeleg(Beleg beleg)
        {
            if (beleg == null)
                return;

            if (beleg.Belege != null)
            {
                foreach (var f in beleg.Belege)
                    AddFaBeleg(f);
            }

            if (!FaBelege.Contains(beleg))
                FaBelege.Add(beleg);
        }

        /// <summary>
        /// Mirrors AddFaBeleg, removing nested sub-orders before the order itself.
        /// </summary>
        private void RemoveFaBeleg(Beleg beleg)
        {
            if (beleg == null)
                return;

            if (beleg.Belege != null)
            {
                foreach (var f in beleg.Belege)
                    RemoveFaBeleg(f);
            }

            if (FaBelege.Contains(beleg))
                FaBelege.Remove(beleg);
        }
    }
}
