/*
 * Turns dispo orders into demand records (BedarfItem): orders are grouped by article, Auspraegung
 * and location, and their required quantities are summed per time window or per end date. The
 * windows are built from Beschaffungszyklus and Wiederbeschaffungszeit. Each Fill method adds its
 * records to the shared list _bedarfe, and SaveResults writes that list to abaDisBedarf, so a Fill
 * call must come before SaveResults. Only FillBedarfeParallel clears the list first; the other
 * three append to whatever it already holds. Each method logs its start and end time through
 * AusfuerungsZeitenData.
 */
using belnetor.Disposition;
using Dapper;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Disposition
{
    internal class BedarfManager
    {
        /// <summary>
        /// The only state in the class, filled by the Fill methods and written by SaveResults. The
        /// parallel variants do not add to it from their worker threads; they collect into a
        /// ConcurrentBag and copy into this list once all groups are done.
        /// </summary>
        List<BedarfItem> _bedarfe = new List<BedarfItem>();

        public BedarfManager()
        {

        }

        /// <summary>
        /// Splits each group's span, from its earliest Sollstarttermin to its latest
        /// Sollendetermin, into windows. Example: start Jan 1, cycle 7, Wiederbeschaffungszeit 3
        /// gives a first window [Jan 1, Jan 11) and then [Jan 11, Jan 18). Windows move past the
        /// first one only when Beschaffungszyklus is greater than zero.
        /// </summary>
        public void FillBedarfeParallel(IDbConnection conn, IDbTransaction trans,
            short mandant, bool mitSicherheitsMenge,
            AutoDispoItemCollection auftraege,
            Dictionary<string, DisBestandItem> bestaende)
        {
            var startTime = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, mandant, "DisModel.Bedarfe.Prepare");

            // Determine the optimal number of threads to use with factor five as in DisModel.Exists
            int maxConcurrency = Environment.ProcessorCount * 5;

            // The bag takes concurrent adds from the consumers. The queue hands groups from the
            // producer task to the PLINQ consumers.
            var bedarfe = new ConcurrentBag<BedarfItem>();
            var queue = new BlockingCollection<IEnumerable<AutoDispoItem>>();

            // Drops the results of any earlier run, so this method replaces the list rather than
            // adding to it.
            _bedarfe.Clear();

            // Processing of a Group (consumer)
            Action<IEnumerable<AutoDispoItem>> action = a =>
            {
                // Declared inside the lambda so each consumer call has its own out variable for
                // TryGetValue.
                DisBestandItem bestand;

                // OrderBy is deferred, so First, Max and every Where below enumerate and sort the
                // group again.
                var ordered = a.OrderBy(o => o.Sollstarttermin.GetValueOrDefault());
                // A GroupBy group always has at least one element, so First cannot throw here.
                var first = ordered.First();

                var periodeVon = first.Sollstarttermin.GetValueOrDefault();
                // Null dates count as DateTime.MinValue. An order whose Sollendetermin is null or
                // earlier than periodeVon falls in no window and is never summed.
                var periodeBis = ordered.Max(o => o.Sollendetermin.GetValueOrDefault());

                // This flag is kept per group. Because it is reset once stock has been added,
                // BestandBasis is added at most once per group.
                var wiederVerfuegbar = mitSicherheitsMenge && first.WiederVerfuegbarDatum != null;

                // Bedarf ergänzen
                var termin = periodeVon;

                // If no end date lies after periodeVon, the loop does not run and the group
                // produces no records.
                for (int laufIndex = 1; termin < periodeBis; laufIndex++)
                {
                    // nächster Periode
                    var nextTermin = periodeVon.AddDays((laufIndex * first.Beschaffungszyklus.GetValueOrDefault()) + first.Wiederbeschaffungszeit.GetValueOrDefault());

                    // filtere Bedarfe nach den Sollende-Termin innerhalb der "termin-nextTermin"
                    var filtered = ordered.Where(i => i.Sollendetermin >= termin && i.Sollendetermin < nextTermin);

                    // gebe Gruppen-Data in BedarfsCollection zurück
                    var mengeBasis = filtered.Sum(i => i.MengeBasisRequired);
                    var mengeBasisNichtVerfuegbar = filtered.Sum(i => i.NichtVerfuegbar.GetValueOrDefault());

                    // The check is "not zero", so a negative total still produces a record. The V2
                    // variants only keep positive totals.
                    if (mengeBasis != 0)
                    {
                        var bdf = new BedarfItem
                        {
                            Mandant = first.Mandant,
                            Artikelnummer = first.Artikelnummer,
                            AuspraegungID = first.AuspraegungID,
                            Standort = first.Standort,
                            Termin = termin,
                            MengeBasis = mengeBasis,
                            MengeBasisNichtVerfuegbar = mengeBasisNichtVerfuegbar
                        };
                        bedarfe.Add(bdf); // Add the item to the bag

                        // Berücksichtige Rechnung AIP 19.0
                        if (wiederVerfuegbar && bdf.Termin > first.WiederVerfuegbarDatum &&
                           bestaende.TryGetValue($"{first.Artikelnummer.Trim()}:{first.AuspraegungID}:{first.Standort.Trim()}".ToLower(), out bestand))
                        {
                            // Adds the stock's BestandBasis to the first window whose Termin is
                            // later than WiederVerfuegbarDatum. The lookup key is article,
                            // Auspraegung and location, with article and location trimmed, joined
                            // by colons and lowercased.
                            bdf.MengeBasis += bestand.BestandBasis.GetValueOrDefault();
                            wiederVerfuegbar = false;
                        }
                    }
                    termin = nextTermin;
                }
            };

            // Task for producer
            Task.Run(() =>
            {
                // Unlike the other variants, this one does not filter out OnDemand items. The
                // grouping key lowercases article and location but does not trim them, while the
                // stock lookup key does trim.
                var groups = auftraege.Flattern().GroupBy(g => new
                {
                    Artikelnummer = g.Artikelnummer.ToLower(),
                    AuspraegugID = g.AuspraegungID,
                    Standort = g.Standort.ToLower()
                });

                foreach (var group in groups)
                {
                    queue.Add(group); // Add the item to the queue
                }

                // Ends GetConsumingEnumerable. Without this call, ForAll would keep waiting for
                // more groups and never return.
                queue.CompleteAdding();
            });

            // Execute queue
            queue.GetConsumingEnumerable()
                .AsParallel()
                .WithDegreeOfParallelism(maxConcurrency) // Set the desired maximum concurrency
                .WithMergeOptions(ParallelMergeOptions.NotBuffered)
                .ForAll(action); // Use ForAll for parallel processing

            // Runs only after ForAll has returned, so every consumer has finished. The order of
            // items taken from the bag is not defined.
            _bedarfe.AddRange(bedarfe);
            AusfuerungsZeitenData.LogEnde(conn, trans, mandant, "DisModel.Bedarfe.Prepare", startTime);
        }

        /// <summary>
        /// Like FillBedarfeParallel, but windows start at today instead of the earliest order date,
        /// OnDemand items are left out, and SicherheitsMengeBedarf is added to each window's
        /// quantity. It does not clear _bedarfe, so its records are appended.
        /// </summary>
        public void FillBedarfeV2Parallel(IDbConnection conn, IDbTransaction trans,
            short mandant,
            AutoDispoItemCollection auftraege,
            Dictionary<string, DisArtikel> artikeln)
        {
            var startTime = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, mandant, "DisModel.Bedarfe.Prepare");

            // Determine the optimal number of threads to use with factor five as in DisModel.Exists
            int maxConcurrency = Environment.ProcessorCount * 5;

            var bedarfe = new ConcurrentBag<BedarfItem>();
            var queue = new BlockingCollection<IEnumerable<AutoDispoItem>>();
            // Grouping happens on the calling thread, so the producer task only has to enqueue the
            // groups.
            var groups = auftraege.Flattern().Where(a => a.Lagerfuehrung != Lagerfuehrung.OnDemand)
                .GroupBy(g => new
                {
                    Artikelnummer = g.Artikelnummer.ToLower(),
                    AuspraegugID = g.AuspraegungID,
                    Standort = g.Standort.ToLower()
                });

            // Processing of a Group (consumer)
            Action<IEnumerable<AutoDispoItem>> action = a =>
            {
                var ordered = a.OrderBy(o => o.Sollstarttermin.GetValueOrDefault());
                var first = ordered.First();

                // Beginn der Betrachtung
                var startTermin = DateTime.Today;
                // DateTime.Today is midnight of the current local date, so every group in one run
                // shares the same window boundaries.
                var termin = startTermin;

                // Ende der Betrachtung
                var periodeBis = ordered.Max(o => o.Sollendetermin.GetValueOrDefault());

                // The laufIndex == 1 term forces one window even when every end date lies before
                // today. That first window has no lower bound, so overdue demand is collected
                // there. Example: today Mar 1, cycle 7, Wiederbeschaffungszeit 3 gives a first
                // window "before Mar 11", which includes February dates, and then [Mar 11, Mar
                // 18).
                for (int laufIndex = 1; laufIndex == 1 || termin <= periodeBis; laufIndex++)
                {
                    // nächster Periode
                    var nextTermin = startTermin.AddDays((laufIndex * first.Beschaffungszyklus.GetValueOrDefault()) + first.Wiederbeschaffungszeit.GetValueOrDefault());

                    // filtere Bedarfe nach den Sollende-Termin innerhalb der "termin-nextTermin"
                    var filtered = (laufIndex == 1) ?
                        ordered.Where(i => i.Sollendetermin < nextTermin) :
                        ordered.Where(i => i.Sollendetermin >= termin && i.Sollendetermin < nextTermin);

                    // gebe Gruppen-Data in BedarfsCollection zurück
                    var mengeBasis = filtered.Sum(i => i.MengeBasisRequired);
                    var mengesicherheit = filtered.Sum(i => i.SicherheitsMengeBedarf.GetValueOrDefault());

                    // Only windows with a positive total produce a record. Zero or negative totals
                    // are dropped.
                    if (mengeBasis + mengesicherheit > decimal.Zero)
                    {
                        var bdf = new BedarfItem
                        {
                            Mandant = first.Mandant,
                            Artikelnummer = first.Artikelnummer,
                            AuspraegungID = first.AuspraegungID,
                            Standort = first.Standort,
                            Termin = termin,
                            MengeBasis = mengeBasis + mengesicherheit
                        };
                        bedarfe.Add(bdf); // Add the item to the bag
                    }
                    termin = nextTermin;
                }
            };

            Task.Run(() =>
            {
                foreach (var group in groups)
                {
                    queue.Add(group); // Add the item to the queue
                }

                queue.CompleteAdding();
            });

            // Execute queue
            queue.GetConsumingEnumerable()
                .AsParallel()
                .WithDegreeOfParallelism(maxConcurrency) // Set the desired maximum concurrency
                .WithMergeOptions(ParallelMergeOptions.NotBuffered)
                .ForAll(action); // Use ForAll for parallel processing

            // Appends without clearing, so any records already in the list are kept.
            _bedarfe.AddRange(bedarfe);
            AusfuerungsZeitenData.LogEnde(conn, trans, mandant, "DisModel.Bedarfe.Prepare", startTime);
        }

        /// <summary>
        /// The sequential form of the V2 bucketing. Here the windows start at the group's earliest
        /// Sollendetermin instead of today, and records go straight into _bedarfe.
        /// </summary>
        public void FillBedarfeV2(IDbConnection conn, IDbTransaction trans,
            short mandant,
            AutoDispoItemCollection auftraege,
            Dictionary<string, DisArtikel> artikeln)
        {
            var startTime = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, mandant, "DisModel.Bedarfe.Prepare");

            // Gruppieren nach Artikel/Auspraegung/Standort
            var groups = auftraege.Flattern().Where(a => a.Lagerfuehrung != Lagerfuehrung.OnDemand)
                .GroupBy(g => new
                {
                    Artikelnummer = g.Artikelnummer.ToLower(),
                    AuspraegugID = g.AuspraegungID,
                    Standort = g.Standort.ToLower()
                });

            // Processing of a Group
            foreach (var group in groups)
            {
                // Sorting by end date makes First the earliest end and Last (used for periodeBis)
                // the latest. Null dates sort first as MinValue.
                var ordered = group.OrderBy(o => o.Sollendetermin.GetValueOrDefault());
                var first = ordered.First();

                // Beginn der Betrachtung
                var startTermin = first.Sollendetermin.GetValueOrDefault();
                var termin = startTermin;

                // Ende der Betrachtung
                var periodeBis = ordered.Last().Sollendetermin.GetValueOrDefault();

                // startTermin is never later than periodeBis, so this loop always runs at least
                // once without needing the guard used in FillBedarfeV2Parallel. The <= lets an
                // order that ends exactly on periodeBis fall into the last window.
                for (int laufIndex = 1; termin <= periodeBis; laufIndex++)
                {
                    // nächster Periode
                    var nextTermin = startTermin.AddDays((laufIndex * first.Beschaffungszyklus.GetValueOrDefault()) + first.Wiederbeschaffungszeit.GetValueOrDefault());

                    // filtere Bedarfe nach den Sollende-Termin innerhalb der "termin-nextTermin"
                    var filtered = (laufIndex == 1) ?
                        ordered.Where(i => i.Sollendetermin < nextTermin) :
                        ordered.Where(i => i.Sollendetermin >= termin && i.Sollendetermin < nextTermin);

                    // gebe Gruppen-Data in BedarfsCollection zurück
                    var mengeBasis = filtered.Sum(i => i.MengeBasisRequired);
                    var mengesicherheit = filtered.Sum(i => i.SicherheitsMengeBedarf.GetValueOrDefault());

                    if (mengeBasis + mengesicherheit > decimal.Zero)
                    {
                        var bdf = new BedarfItem
                        {
                            Mandant = first.Mandant,
                            Artikelnummer = first.Artikelnummer,
                            AuspraegungID = first.AuspraegungID,
                            Standort = first.Standort,
                            Termin = termin,
                            MengeBasis = mengeBasis + mengesicherheit
                        };
                        _bedarfe.Add(bdf);
                    }

                    termin = nextTermin;
                }
            }

            AusfuerungsZeitenData.LogEnde(conn, trans, mandant, "DisModel.Bedarfe.Prepare", startTime);
        }

        /// <summary>
        /// Makes one record per distinct Sollendetermin rather than per window, because the
        /// grouping key includes the date. The quantity is the required basis plus the orders'
        /// safety demand. When mitSicherheitsMenge is set, the stock's SicherheitsMenge can also be
        /// added.
        /// </summary>
        public void FillBedarfe(IDbConnection conn, IDbTransaction trans,
            short mandant, bool mitSicherheitsMenge,
            AutoDispoItemCollection auftraege,
            Dictionary<string, DisBestandItem> bestaende)
        {
            DisBestandItem bestand;
            var startTime = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, mandant, "DisModel.Bedarfe.Prepare");

            // Gruppieren nach Artikel/Auspraegung/Standort/Termin
            var groups = auftraege.Flattern().Where(a => a.Lagerfuehrung != Lagerfuehrung.OnDemand)
                .GroupBy(g => new
                {
                    Artikelnummer = g.Artikelnummer.ToLower(),
                    AuspraegugID = g.AuspraegungID,
                    Standort = g.Standort.ToLower(),
                    Termin = g.Sollendetermin.GetValueOrDefault()
                });

            // Processing of a Group
            foreach (var group in groups)
            {
                var ordered = group.OrderBy(o => o.Sollendetermin.GetValueOrDefault());
                var first = ordered.First();

                // Every item in a group has the same end date, so periodeVon is simply that date.
                var periodeVon = first.Sollendetermin.GetValueOrDefault();

                var mengebasis = group.Sum(i => i.MengeBasisRequired);
                var mengesicherheit = group.Sum(i => i.SicherheitsMengeBedarf.GetValueOrDefault());

                // Only the basis quantity is checked. A date whose orders carry safety demand but
                // no basis demand produces no record.
                if (mengebasis > 0)
                {
                    var bdf = new BedarfItem
                    {
                        Mandant = first.Mandant,
                        Artikelnummer = first.Artikelnummer,
                        AuspraegungID = first.AuspraegungID,
                        Standort = first.Standort,
                        Termin = periodeVon,
                        MengeBasis = mengebasis + mengesicherheit
                    };
                    _bedarfe.Add(bdf);

                    // Berücksichtige Rechnung AIP 19.0
                    if (mitSicherheitsMenge &&
                        bdf.Termin > first.WiederVerfuegbarDatum.GetValueOrDefault() &&
                       bestaende.TryGetValue($"{first.Artikelnummer.Trim()}:{first.AuspraegungID}:{first.Standort.Trim()}".ToLower(), out bestand) &&
                       (first.WiederVerfuegbarDatum != null || first.Parent == null))
                    {
                        // A null WiederVerfuegbarDatum counts as MinValue in the date test, so
                        // then only the Parent == null condition decides. No once-only flag is
                        // kept here, so every qualifying date group of an article gets the
                        // SicherheitsMenge added.
                        bdf.MengeBasis += bestand.SicherheitsMenge.GetValueOrDefault();
                    }
                }
            }

            AusfuerungsZeitenData.LogEnde(conn, trans, mandant, "DisModel.Bedarfe.Prepare", startTime);
        }

        /// <summary>
        /// Deletes all of the mandant's abaDisBedarf rows and then bulk-inserts _bedarfe, both
        /// inside the same transaction. If _bedarfe is empty, the mandant's rows are just removed.
        /// commandTimeout 0 lets the delete run with no time limit.
        /// </summary>
        public void SaveResults(IDbConnection conn, IDbTransaction trans, short mandant)
        {
            var startTime = DateTime.Now;
            AusfuerungsZeitenData.LogStart(conn, trans, mandant, "DisModel.Bedarfe.Save");

            conn.Execute(@"delete from abaDisBedarf where Mandant = @mandant", new { mandant }, transaction: trans, commandTimeout: 0);

            BedarfData.BulkInsert(conn, trans, _bedarfe);

            AusfuerungsZeitenData.LogEnde(conn, trans, mandant, "DisModel.Bedarfe.Save", startTime);
        }

        private static Logger _logger = LogManager.GetCurrentClassLogger();
    }
}
