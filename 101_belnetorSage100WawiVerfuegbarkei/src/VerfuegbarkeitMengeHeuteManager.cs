/*
 * Recomputes USER_MengeVerfuegbarHeute for every queued variant of one Mandant. In PrepareIntern
 * the code reads the queue and clears this connection's old stock rows. For each distinct variant
 * it then builds the article structure through the cache and lets BestandHelper collect stock
 * rows. ExecuteIntern writes those rows per variant, updates the variant's quantity and clears its
 * done-marker, deletes the queue up to the highest ID read, and then recomputes StuecklistenTyp-2
 * articles. A validation then re-queues negative variants that lack a delivery date, and if any
 * negative variant exists, a second prepare and execute pass runs. Message may be null, in which
 * case progress reporting is skipped.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public class VerfuegbarkeitMengeHeuteManager
    {
        #region Properties

        public Mandant Mandant { get; }

        public VerfuegbarkeitBestandHelper BestandHelper { get; }

        public Message Message { get; }

        /// <summary>
        /// Gathers every queue row read, including those read in a second pass, and its highest ID
        /// bounds the queue delete.
        /// </summary>
        private List<VerfuegbarkeitArtikelItem> Items { get; set; } = new List<VerfuegbarkeitArtikelItem>();

        /// <summary>
        /// Shared by both passes, so structures built in the first pass are available to the
        /// second.
        /// </summary>
        internal ArtikelStructureCache _artikelStructureCache;

        #endregion Properties

        public VerfuegbarkeitMengeHeuteManager(Mandant mandant, Message message)
        {
            Mandant = mandant;
            Message = message;

            BestandHelper = new VerfuegbarkeitBestandHelper(mandant);
            _artikelStructureCache = new ArtikelStructureCache();
        }

        /// <summary>
        /// There is at most one extra pass. It picks up the variants that
        /// ValidateMengeVerfuegbarNegativ has just re-queued.
        /// </summary>
        public void Execute()
        {
            PrepareIntern();
            ExecuteIntern();

            if (!ValidateMengeVerfuegbarNegativ())
            {
                PrepareIntern();
                ExecuteIntern();
            }
        }

        #region Prepare

        private void PrepareIntern()
        {
            Items.AddRange(VerfuegbarkeitArtikelData.Get(Mandant));

            // An empty queue ends the pass before any stock rows are deleted.
            if (!Items.Any())
                return;

            // Clearing first means this connection starts with no stock rows before BestandHelper
            // collects new ones.
            VerfuegbarkeitBestandData.Delete(Mandant);

            // Grouping by variant makes each variant computed once, even when it was queued
            // several times.
            IEnumerable<IGrouping<(string Artikelnummer, int AuspraegungID), VerfuegbarkeitArtikelItem>> queryItems = Items.GroupBy(a => (a.Artikelnummer, a.AuspraegungID));
            Message?.DoMeterInit(Properties.Resources.InfoProcessingVerfuegbarkeitMengeHeutePrepare, queryItems.Count());

            foreach ((string Artikelnummer, int AuspraegungID) key in queryItems.Select(a => a.Key))
            {
                try
                {
                    ArtikelItem artikelItem = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                        Mandant.Id, key.Artikelnummer, true);

                    string auftragPositionPpsRef = PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(Mandant, key.Artikelnummer, key.AuspraegungID);

                    ArtikelStructure artikelStructure = _artikelStructureCache.GetArtikelStructure(Mandant, artikelItem, key.AuspraegungID, auftragPositionPpsRef);

                    // The collected rows end up in BestandHelper.Bestaende, keyed by structure,
                    // which ExecuteIntern iterates.
                    BestandHelper.GetBestand(artikelStructure);
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);

                    // Queue the variant again so the cleanup by highest ID keeps it for the next run.
                    VerfuegbarkeitArtikelItem queuedItem = Items.First(a => a.Artikelnummer == key.Artikelnummer && a.AuspraegungID == key.AuspraegungID);
                    // The new row keeps the Herkunft of the first queued entry for the variant.
                    VerfuegbarkeitArtikelData.Save(Mandant, new VerfuegbarkeitArtikelItem
                    {
                        Mandant = Mandant.Id,
                        Artikelnummer = key.Artikelnummer,
                        AuspraegungID = key.AuspraegungID,
                        Datum = DateTime.Now,
                        Herkunft = queuedItem.Herkunft
                    });
                }
                finally
                {
                    Message?.DoMeterUpdate();
                }
            }

            Message?.DoMeterRemove();
        }

        #endregion Prepare

        #region Execute

        private void ExecuteIntern()
        {
            // With nothing collected, neither the queue delete nor the Stuecklistentyp-2 update
            // runs.
            if(!BestandHelper.Bestaende.Any())
                return;

            try
            {
                Message?.DoMeterInit(Properties.Resources.InfoProcessingVerfuegbarkeitMengeHeuteExecute, BestandHelper.Bestaende.Count);

                foreach (ArtikelStructure artikelStructure in BestandHelper.Bestaende.Keys)
                {
                    // Old rows of the variant are removed first, so the saved set is exactly the
                    // freshly collected one.
                    VerfuegbarkeitBestandData.Delete(Mandant, artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId);

                    foreach (VerfuegbarkeitBestandItem item in BestandHelper.Bestaende[artikelStructure])
                        VerfuegbarkeitBestandData.Save(Mandant, item);

                    // This must follow the saves because its SQL reads the rows just written.
                    VerfuegbarkeitBestandData.SetArtikelVerfuegbarkeitMenge(Mandant, artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId);

                    // Passing null clears the done-marker, which makes the variant visible again
                    // to the negative check that filters on a null marker.
                    VerfuegbarkeitArtikelData.SetArtikelVerfuegbarkeitLieferterminVerschiebungStatus(Mandant, artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId, null);

                    Message?.DoMeterUpdate();
                }

                // Rows re-queued during this run have higher IDs than any row read, so they
                // survive. An exception anywhere in the loop jumps to the catch, skipping this
                // delete and leaving the queue intact.
                VerfuegbarkeitArtikelData.Delete(Mandant, Items.Max(a => a.ID));
                // Runs after all per-variant updates because it reads the components' new
                // quantities.
                VerfuegbarkeitBestandData.SetArtikelVerfuegbarkeitMengeHSL(Mandant);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            finally
            {
                Message?.DoMeterRemove();
            }
        }

        #endregion Execute

        #region MengeVerfuegbarHeute negativ

        private bool ValidateMengeVerfuegbarNegativ()
        {
            List<VerfuegbarkeitBestandItem> items = new List<VerfuegbarkeitBestandItem>();
            // Passing true skips variants whose done-marker is set.
            items.AddRange(VerfuegbarkeitBestandData.GetArtikelVerfuegbarkeitMengeNegativ(Mandant, true));

            // Only negative variants without a negative stock row, and so without a delivery date,
            // are queued again.
            foreach (VerfuegbarkeitBestandItem item in items.Where(a => a.Lieferdatum == null))
            {
                VerfuegbarkeitArtikelItem artikelItem = new VerfuegbarkeitArtikelItem
                {
                    Mandant = Mandant.Id,
                    Artikelnummer = item.Artikelnummer,
                    AuspraegungID = item.AuspraegungID,
                    Datum = DateTime.Now,
                    Herkunft = "falsche Menge verfügbar Heute"
                };

                VerfuegbarkeitArtikelData.Save(Mandant, artikelItem);
            }

            // False whenever any negative variant was found, even one with a delivery date, and
            // that triggers the second pass in Execute.
            bool result = !items.Any();

            return result;
        }

        #endregion MengeVerfuegbarHeute negativ
    }
}
