/*
 * Expands order templates into dated orders, one per procurement interval, each sized by the
 * planned demand in that interval. PrepareAuftrageParallel must run first: it stores the plans,
 * rhythms and outflows that every other method reads, and it fills TemplateAuftraege and
 * ResultAuftraege. Its parallel worker changes templates in place. Under locks, it sets aside
 * templates used as resources in HeadAuftraegeAsRessources and records rhythm data.
 * PrepareHeadsAsRessources or PrepareHeadAsRessource later expand the set-aside heads into
 * ResultAuftraege.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using NLog;

namespace belnetor.Disposition
{
    public class AuftraegeManager
    {
        public AutoDispoItemCollection ResultAuftraege { get; private set; }
        /// <summary>
        /// Holds the input items themselves, so the worker's changes to a template (reset quantity
        /// and end date, shortfall) show here too.
        /// </summary>
        public AutoDispoItemCollection TemplateAuftraege { get; private set; }

        private static Logger _logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Plan lines per item, looked up by CollectionKey and, in ShiftHeadAuftragAsRessource, by
        /// a trimmed lowercase artikel:auspraegung:standort string.
        /// </summary>
        private Dictionary<string, List<DisPlanItem>> _plans;

        /// <summary>
        /// Rhythm lists keyed by Produktgruppe; the first entry whose DatumBis lies after an
        /// order's end date is taken, so list order decides the match.
        /// </summary>
        private Dictionary<string, List<BeschaffungRhythmusItem>> _beschaffungRythmos;

        private IEnumerable<DisZugangItem> _maAbgaenge;

        /// <summary>
        /// contains unused head auftraege as ressources
        /// </summary>
        public AutoDispoItemCollection HeadAuftraegeAsRessources { get; private set; } = new AutoDispoItemCollection();

        /// <summary>
        /// Filled by parallel workers under a lock on the list itself, one entry per processed
        /// order that finds a rhythm; this class never clears it.
        /// </summary>
        public List<BeshaffungsRhythmusStammItem> BeshaffungsRhythmusStammItems { get; set; } = new List<BeshaffungsRhythmusStammItem>();

        public Dictionary<string, List<AutoDispoItem>> AuftraegeArtikelCache { get; private set; }

        public void PrepareAuftrageParallel(Dictionary<string, List<DisPlanItem>> plans, IEnumerable<DisZugangItem> maAbgaenge, IEnumerable<AutoDispoItem> auftraege, Dictionary<string, List<BeschaffungRhythmusItem>> beschaffungRythmos)
        {
            DateTime startTime = DateTime.Now;
            _plans = plans;
            _beschaffungRythmos = beschaffungRythmos;
            _maAbgaenge = maAbgaenge;
            TemplateAuftraege = new AutoDispoItemCollection();
            TemplateAuftraege.AddRange(auftraege);
            ResultAuftraege = new AutoDispoItemCollection();
           
            PrepareAuftraegeParallel(auftraege, true);
          
            // Groups results by lowercase article, AuspraegungID with null as 0, and location,
            // then keys each group as article:auspraegung:standort with the parts trimmed; for
            // example "ABC ", null and "Lager1" give abc:0:lager1.
            AuftraegeArtikelCache = ResultAuftraege.GroupBy(g => new { Artikelnummer = g.Artikelnummer.ToLower(), AuspraegungID = g.AuspraegungID.GetValueOrDefault(), Standort = g.Standort.ToLower() })
             .ToDictionary(d => string.Format("{0}:{1}:{2}", d.Key.Artikelnummer.Trim(),d.Key.AuspraegungID, d.Key.Standort.Trim()).ToLower(), d=>d.ToList());
        }

        /// <summary>
        /// Stretches an existing order to end at sollEndTermin and adds to its quantity the base
        /// and resolved plan quantities dated from its Sollstarttermin inclusive up to
        /// sollEndTermin exclusive; with no plan for the key the item is left unchanged.
        /// </summary>
        public void ShiftHeadAuftragAsRessource(AutoDispoItem item, DateTime sollEndTermin)
        {
            List<DisPlanItem> plans;
            if (!_plans.TryGetValue(string.Format("{0}:{1}:{2}", item.Artikelnummer.Trim(), item.AuspraegungID, item.Standort.Trim()).ToLower(), out plans))
                return;

            var nextTermin = sollEndTermin;

            // Example: start day 1, end day 15, plan lines on day 1 (10+0), day 10 (5+2) and day
            // 15 (8) add 17, since day 15 is excluded.
            var addMenge = plans.Where(p => p.Termin >= item.Sollstarttermin && p.Termin < nextTermin).Sum(p => p.MengeBasis.GetValueOrDefault() + p.MengeBasisAufgeloest.GetValueOrDefault());

            item.SetSollMenge(item.Sollmenge.GetValueOrDefault() + addMenge);
            item.SetSollEndTermin(nextTermin);

        }

        /// <summary>
        /// Runs the set-aside heads through the same worker with the resource check off and appends
        /// their clones to ResultAuftraege; rhythm records are added for them again.
        /// </summary>
        public void PrepareHeadsAsRessources()
        {
            PrepareAuftraegeParallel(HeadAuftraegeAsRessources, false);
        }

        /// <summary>
        /// Expands one set-aside head, starting one procurement cycle after its end date and
        /// stepping a cycle at a time up to the last plan date. Each interval [termin, nextTermin)
        /// with nonzero demand yields a clone of the first template with the same CollectionKey,
        /// sized at demand plus addMengeToPlan, with end date termin. Intervals without demand
        /// yield nothing. The head is then removed from HeadAuftraegeAsRessources.
        /// </summary>
        public void PrepareHeadAsRessource(AutoDispoItem item, decimal addMengeToPlan)
        {
            List<DisPlanItem> plans;
            if (!_plans.TryGetValue(item.CollectionKey, out plans))
                return;

            DateTime maxPEnde;
            var termin = item.Sollendetermin.GetValueOrDefault().AddDays(item.Beschaffungszyklus.GetValueOrDefault());

            maxPEnde = plans.Max(p => p.Termin);
            while (termin <= maxPEnde)
            {
                var nextTermin = termin.AddDays(item.Beschaffungszyklus.GetValueOrDefault());
                // An interval ending before the horizon is stretched to it, so all demand up to
                // the horizon lands in one order; for example termin day 10, cycle 7, horizon day
                // 30 gives nextTermin day 30.
                if (nextTermin < item.DisponierenHorizont.GetValueOrDefault())
                {
                    nextTermin = item.DisponierenHorizont.GetValueOrDefault();
                }

                var pMenge = plans.Where(p => p.Termin >= termin && p.Termin < nextTermin).Sum(p => p.MengeBasis.GetValueOrDefault() + p.MengeBasisAufgeloest.GetValueOrDefault());
                if (pMenge == decimal.Zero)
                {
                    termin = nextTermin;
                    continue;
                }

                var parent = TemplateAuftraege.First(a => a.CollectionKey == item.CollectionKey).Clone(null);

                parent.SetNewKeys();
                parent.SetSollMenge(pMenge + addMengeToPlan);
                parent.SetSollEndTermin(termin);

                ResultAuftraege.Add(parent);

                termin = nextTermin;
            }

            HeadAuftraegeAsRessources.Remove(item);
        }

        /// <summary>
        /// A producer task feeds the items into a blocking collection while a PLINQ ForAll consumes
        /// them with up to five workers per processor. Each worker adds its clones to a concurrent
        /// bag, and templates without a plan produce nothing.
        /// </summary>
        private void PrepareAuftraegeParallel(IEnumerable<AutoDispoItem> auftraege, bool headAsRessource)
        {
            int parallelCount = Environment.ProcessorCount*5;
            var result = new ConcurrentBag<AutoDispoItem>();
            var collection = new BlockingCollection<AutoDispoItem>();

            Task.Run(() => {
                foreach (AutoDispoItem item in auftraege) { collection.Add(item); }
                collection.CompleteAdding();
            });


            var prepareAuftraege = new Action<AutoDispoItem>((AutoDispoItem a) =>
            {
                var stopWatch = new DebugStopwatch();
                stopWatch.Start();

                List<DisPlanItem> plans;
                if (!_plans.TryGetValue(a.CollectionKey, out plans))
                    return;

                DateTime? skipDate = null;
                // Templates that have a parent, that share article and AuspraegungID with an item
                // that has one, or that have a matching outflow are reset and kept aside, yet
                // still go through the steps below.
                if (headAsRessource)
                {
                    //Wird dieser Auftrag als Ressource (Zugang, AV-Abgang) verwendet, auf Seite legen
                    //und für die anderen Aufträge berücksichtigen
                    if (TemplateAuftraege.UsedAsRessource(a) || _maAbgaenge.Any(b => b.Artikelnummer == a.Artikelnummer && b.AuspraegungID == a.AuspraegungID))
                    {
                        lock (HeadAuftraegeAsRessources)
                            HeadAuftraegeAsRessources.Add(a);
                        a.SetSollMenge(decimal.Zero);
                        a.SetSollEndTermin(DateTime.Today);
                        a.UnterdeckungRWDatum = 0;
                    }
                }

                if (!string.IsNullOrWhiteSpace(a.Produktgruppe) && _beschaffungRythmos.ContainsKey(a.Produktgruppe))
                {
                    var beschaffungRythmos = _beschaffungRythmos[a.Produktgruppe];

                    var beschaffungsRythmus = beschaffungRythmos.FirstOrDefault(b => b.DatumBis > a.Sollendetermin);

                    if (beschaffungsRythmus != null)
                    {
                        var beshaffungsRhythmusStamm = new BeshaffungsRhythmusStammItem()
                        {
                            Artikelnummer = a.Artikelnummer,
                            AuspraegungId = a.AuspraegungID.GetValueOrDefault(),
                            Mandant = a.Mandant,
                            BeschaffungsRhythmusBeginnNext = beschaffungsRythmus.DatumVon,
                            BeschaffungsRhythmusEndeNext = beschaffungsRythmus.DatumBis
                        };

                        lock (BeshaffungsRhythmusStammItems)
                            BeshaffungsRhythmusStammItems.Add(beshaffungsRhythmusStamm);

                        // Only MengeBasis counts here, in (Sollendetermin, DatumBis]; for example
                        // a shortfall of -5 and 20 in that window leaves -25.
                        var pMenge = plans.Where(p => p.Termin > a.Sollendetermin && p.Termin <= beschaffungsRythmus.DatumBis).Sum(p => p.MengeBasis.GetValueOrDefault());
                        a.SetSollEndTermin(beschaffungsRythmus.DatumBis);
                        a.UnterdeckungRWDatum = a.UnterdeckungRWDatum - pMenge;

                        // Evaluated after SetSollEndTermin with the same predicate; a match fills
                        // the overnext fields, and its DatumBis becomes the end of the first
                        // interval through skipDate.
                        var oBeshaffungsRythmus = beschaffungRythmos.FirstOrDefault(b => b.DatumBis > a.Sollendetermin);
                        if (oBeshaffungsRythmus != null)
                        {
                            beshaffungsRhythmusStamm.BeschaffungsRhythmusBeginnOvernext = oBeshaffungsRythmus.DatumVon;
                            beshaffungsRhythmusStamm.BeschaffungsRhythmusEndeOvernext = oBeshaffungsRythmus.DatumBis;

                            skipDate = oBeshaffungsRythmus.DatumBis;
                        }
                    }
                }

                // Each interval (termin, nextTermin] becomes one order with end date termin and
                // sized by its MengeBasis sum, created even when that sum is zero, until termin
                // passes the last plan date.
                var termin = a.Sollendetermin.GetValueOrDefault();

                DateTime maxPEnde;

                maxPEnde = plans.Max(p => p.Termin);
                while (termin <= maxPEnde)
                {
                    var nextTermin = termin.AddDays(a.Beschaffungszyklus.GetValueOrDefault());

                    if (skipDate != null)
                    {
                        nextTermin = skipDate.Value;
                        skipDate = null;
                    }

                    if (nextTermin < a.DisponierenHorizont.GetValueOrDefault())
                        nextTermin = a.DisponierenHorizont.GetValueOrDefault();

                    // An end less than one cycle past the horizon snaps back to the horizon; for
                    // example termin day 25, cycle 7, horizon day 30 gives day 32, which is only 2
                    // days past, so day 30. From day 30 the next end is day 37, which stays.
                    if (a.DisponierenHorizont != null && nextTermin.Subtract(a.DisponierenHorizont.GetValueOrDefault()).TotalDays < a.Beschaffungszyklus.GetValueOrDefault())
                        nextTermin = a.DisponierenHorizont.GetValueOrDefault();

                    var pMenge = plans.Where(p => p.Termin > termin && p.Termin <= nextTermin).Sum(p => p.MengeBasis.GetValueOrDefault());

                    // The carried shortfall is added once, to the first order, and then cleared.
                    if (a.UnterdeckungRWDatum < decimal.Zero)
                    {
                        pMenge += Math.Abs(a.UnterdeckungRWDatum.GetValueOrDefault());
                        a.UnterdeckungRWDatum = decimal.Zero;
                    }

                    var newAuftrag = a.Clone(null);
                    newAuftrag.SetNewKeys();
                    newAuftrag.SetSollMenge(pMenge);
                    newAuftrag.SetSollEndTermin(termin);

                    result.Add(newAuftrag);

                    termin = nextTermin;
                }

                stopWatch.Stop();
                stopWatch.LogDuration(_logger, $"Processed {a.Artikelnummer}:{a.AuspraegungID}:{a.Standort}");
            });

            // ForAll blocks until every item has been processed, so result is complete on the next
            // line; its order is arbitrary.
            collection.GetConsumingEnumerable().AsParallel().WithDegreeOfParallelism(parallelCount).WithMergeOptions(ParallelMergeOptions.NotBuffered).ForAll(prepareAuftraege);
            ResultAuftraege.AddRange(result);
        }
    }
}
