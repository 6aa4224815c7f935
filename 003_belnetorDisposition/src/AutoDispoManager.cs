/*
 * Builds the automatic disposition orders for one client. PrepareAuftrageParallel loads plans and
 * stock, expands each order template into dated order trees, applies resource switches, and then
 * distributes stock through the trees level by level. SaveResults writes the flattened results and
 * the stock expiry data, and it relies on ResultAuftraege and BestandMgr, which only Prepare
 * creates. Plans, templates, caches and results are kept as instance state shared between these
 * steps, and part of that state is filled from many threads.
 */
using belnetor.Disposition;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using NLog;

namespace belnetor.Disposition
{
    public class AutoDispoManager
	{
		/// <summary>
		/// Keyed by lowercase trimmed article:variant:location, which is the same format as
		/// CollectionKey and as the lookup during expansion.
		/// </summary>
		private Dictionary<string, List<DisPlanItem>> _plans;
        private MandantConfig _manConfig;
        public DisBestandManager BestandMgr { get; private set; }

        public Dictionary<string, List<AutoDispoItem>> AuftraegeArtikelCache { get; private set; }

        public Dictionary<string, List<AutoDispoItem>> AuftraegeSkiped { get; private set; } = new Dictionary<string, List<AutoDispoItem>>();

		public AutoDispoItemCollection ResultAuftraege { get; private set; }

		public AutoDispoItemCollection TemplateAuftraege { get; private set; }

		public AutoDispoItemCollection HeadAuftraegeAsRessources { get; private set; }

        private RessSwitchManager _ressSwitchManager = new RessSwitchManager();

        public AutoDispoManager(MandantConfig manConfig)
        {
            _manConfig = manConfig;
        }
		public void PrepareAuftrageParallel(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<DisArtikel> artikelItems)
		{
			var stopWatch = DateTime.Now;
			AusfuerungsZeitenData.LogStart(conn, trans, manId, "DisModel.AutoDispo.Prepare");
			ResultAuftraege = new AutoDispoItemCollection();

			var plans = DisPlanData.GetAll(conn, trans, manId);
			_plans = plans.GroupBy(g =>
				new { Artikelnummer = g.Artikelnummer.ToLower().Trim(), AuspraegungId = g.AuspraegungId, Standort = g.Standort.ToLower().Trim() }
			)
			.ToDictionary(d => $"{d.Key.Artikelnummer}:{d.Key.AuspraegungId}:{d.Key.Standort}".ToLower(), d => d.ToList());

			BestandMgr = new DisBestandManager(_manConfig);
			BestandMgr.Init(conn, trans, manId, artikelItems);

			// Templates are expanded before the resource switch, because the switch works on
			// ResultAuftraege. The article cache is built afterwards, so it sees the switched
			// orders.
			PrepareKopfeParallel(conn, trans, manId);

            _ressSwitchManager = new RessSwitchManager();
            _ressSwitchManager.Init(conn, trans, manId);
			_ressSwitchManager.SwitchAuftragModeDate(ResultAuftraege);

			// A null AuspraegungID becomes 0 in this key.
			AuftraegeArtikelCache = ResultAuftraege.GroupBy(g => new { Artikelnummer = g.Artikelnummer.ToLower().Trim(), AuspraegungID = g.AuspraegungID ?? 0, Standort = g.Standort.ToLower().Trim() }
			).ToDictionary(d => $"{d.Key.Artikelnummer}:{d.Key.AuspraegungID}:{d.Key.Standort}".ToLower(), d => d.ToList());

			DistributeBestand(0);

			AusfuerungsZeitenData.LogEnde(conn, trans, manId, "DisModel.AutoDispo.Prepare", stopWatch);
		}

		public void SaveResults(IDbConnection conn, IDbTransaction trans, short mandant)
		{
			var stopWatch = DateTime.Now;
			AusfuerungsZeitenData.LogStart(conn, trans, mandant, "DisModel.AutoDispo.Save");

			AutoDispoData.BulkInsert(conn, trans, mandant, ResultAuftraege.Flattern());
			BestandMgr.SaveVerfall(conn, trans, mandant);

			AusfuerungsZeitenData.LogEnde(conn, trans, mandant, "DisModel.AutoDispo.Save", stopWatch);
		}

		private static Logger _logger = LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Works on the orders at one tree level that have subitems, sorted by Prio and grouped by
		/// article, variant and location. A group is skipped and flagged when its article also
		/// occurs deeper than level + 1, or when it was skipped earlier. AuftraegeSkiped keeps such
		/// groups skipped at every later level. After one group is distributed, a parent-level
		/// request restarts at level 1 and a same-level request repeats this level. The loop then
		/// continues with the remaining groups.
		/// </summary>
		void DistributeBestand(int level)
		{
			var stopWatch = new DebugStopwatch();

			stopWatch.Start();

			var callAgain = false;
			foreach (var item in ResultAuftraege.EnumerateLevel(level).Where(a => a.SubItems.Any()).OrderBy(i =>i.Prio).GroupBy(g => new { Artikelnummer = g.Artikelnummer.ToLower(), AuspraegungID = g.AuspraegungID, Standort = g.Standort.ToLower() }
			))
			{
				if(AuftraegeArtikelCache[item.First().CollectionKey].Any(a => a.FaEbene > level + 1) || AuftraegeSkiped.ContainsKey(item.First().CollectionKey))
				{
					foreach(var i in item)
						i.DistributeBestandSkiped = true;

					AuftraegeSkiped[item.First().CollectionKey] = AuftraegeArtikelCache[item.First().CollectionKey];
					continue;
				}

				// The query keeps only items with subitems, so this becomes true as soon as one
				// group is not skipped. That triggers the next level after the loop.
				callAgain = callAgain || item.Any(i => i.SubItems.Any());

				bool callAgainLevel;
				bool callAgainLevelParent;

				// Within a group, orders are handed over by Sollstarttermin, so earlier starts are
				// served first.
				BestandMgr.DistributeBestand(ResultAuftraege, item.OrderBy(i => i.Sollstarttermin).ToList(), _ressSwitchManager, out callAgainLevel, out callAgainLevelParent);
				
                if (callAgainLevelParent)
					DistributeBestand(1);

                if (callAgainLevel)
                    DistributeBestand(level);
            }

			stopWatch.Stop();

			stopWatch.LogDuration(_logger, $"Distribute bestand: level: {level}");

			if (callAgain)
				DistributeBestand(level + 1);
		}

		/// <summary>
		/// A background task feeds the templates into a BlockingCollection while PLINQ consumes
		/// them with ProcessorCount * 5 workers. The consumer ends once CompleteAdding has been
		/// called and the collection is drained. Clones are collected in a ConcurrentBag and added
		/// to ResultAuftraege in one call at the end, so their order does not follow the template
		/// order.
		/// </summary>
		private void PrepareAuftraegeParallel(IEnumerable<AutoDispoItem> auftraege)
		{
			int degreeOfParallelismn = Environment.ProcessorCount * 5;

			ConcurrentBag<AutoDispoItem> result = new ConcurrentBag<AutoDispoItem>();

			BlockingCollection<AutoDispoItem> collection = new BlockingCollection<AutoDispoItem>();

			Task.Run(() =>
			{
				foreach (var item in auftraege)
				{
					collection.Add(item);
				}
				collection.CompleteAdding();
			});

			collection.GetConsumingEnumerable()
                  .AsParallel()
                  .WithDegreeOfParallelism(degreeOfParallelismn)
                  .WithMergeOptions(ParallelMergeOptions.NotBuffered)
                  .ForAll(a =>
                  {
						DateTime termin;
						var stopWatch = new DebugStopwatch();

						stopWatch.Start();
						// A template used as a resource by other orders yields only a head copy
						// with quantity 0, no safety demand and today's end date. The template
						// itself is recorded in HeadAuftraegeAsRessources.
						if (TemplateAuftraege.UsedAsRessource(a))
						{
							HeadAuftraegeAsRessources.Add(a);
							var onlyHead = a.Clone(null);
							onlyHead.SetNewKeys();
							onlyHead.SetSollMenge(0);
							onlyHead.SetSollEndTermin(DateTime.Today);
                            onlyHead.SicherheitsMengeBedarf = 0;
							result.Add(onlyHead);
						}
						else
						{
							BestandMgr.SetTopLevelBestand(a);
							List<DisPlanItem> plan;
							// A template without plan rows produces no orders. The return ends
							// only this template's lambda.
							if (!_plans.TryGetValue($"{a.Artikelnummer.Trim()}:{a.AuspraegungID}:{a.Standort.Trim()}".ToLower(), out plan))
								return;

							termin = a.Sollendetermin.GetValueOrDefault();

							var endTermin = plan.Max(p => p.Termin);
							// Buckets run from the template's end date to the last plan date, each
							// Beschaffungszyklus days long and stretched up to
							// DisponierenHorizont. For example, a start on the 1st with a cycle of
							// 7 and a horizon of the 20th gives 1st–19th and then 20th–26th.
							while (termin <= endTermin)
							{
								var nextTermin = termin.AddDays(a.Beschaffungszyklus.Value);
								if(nextTermin < a.DisponierenHorizont.GetValueOrDefault())
								{
									nextTermin = a.DisponierenHorizont.GetValueOrDefault();
								}

								var bedarf = plan.Where(p => p.Termin >= termin && p.Termin < nextTermin).Sum(p => (p.MengeBasis ?? 0) + (p.MengeBasisAufgeloest ?? 0));
                                var sibaBedarf = 0m;

                                // A negative coverage shortfall is added to the first bucket
                                // evaluated and then cleared, so it is counted once per template.
                                if (a.UnterdeckungRWDatum < 0)
                                {
                                    bedarf += Math.Abs((decimal)a.UnterdeckungRWDatum);
                                    a.UnterdeckungRWDatum = 0;
                                }
                                
                                // sibaBedarf stays 0 here, so bedarf alone decides whether the
                                // bucket is skipped.
                                if (bedarf == 0 && sibaBedarf == 0)
                                {
                                    termin = nextTermin;
                                    continue;
                                }

                                // Each non-empty bucket becomes its own order tree, with new keys,
                                // the demand scaled through the tree and an end date at the bucket
                                // start.
                                var clone = a.Clone(null);
								clone.SetNewKeys();
								clone.SetSollMenge(bedarf);
								clone.SetSollEndTermin(termin);
                                clone.SicherheitsMengeBedarf = sibaBedarf;
	
								result.Add(clone);

								termin = nextTermin;
							}

							stopWatch.Stop();
							stopWatch.LogDuration(_logger, $"Processed {a.Artikelnummer}:{a.AuspraegungID}:{a.Standort}");
						}
					}
                  );
			ResultAuftraege.AddRange(result);
		}

		private void PrepareKopfeParallel(IDbConnection conn, IDbTransaction trans, short manId)
		{
			var stopWatch = new DebugStopwatch();

			stopWatch.Start();
			// The loaded templates are kept in TemplateAuftraege for the resource checks before
			// they are expanded.
			var auftraege = AutoDispoData.GetAuftraegeTemplates(conn, trans, manId);
			stopWatch.LogDuration(_logger, $"AutoDispoData.GetAuftraegeTemplates Count: {auftraege.Count()}");

			TemplateAuftraege = new AutoDispoItemCollection();
			TemplateAuftraege.AddRange(auftraege);
			HeadAuftraegeAsRessources = new AutoDispoItemCollection();
			PrepareAuftraegeParallel(auftraege);
		}
	}
}
