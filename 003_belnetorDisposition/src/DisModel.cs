using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Disposition.Bestand;
using Dapper;

namespace belnetor.Disposition
{
    /// <summary>
    /// The data preparation of the disposition for one client: articles, future stock, order
    /// hierarchy with stock distribution, and demands; each step logs its run time.
    /// </summary>
    public class DisModel
    {
        private const int Steps = 6;

        /// <summary>
        /// what: the licensed parts (2 production, 4 purchase, 8 framework contracts) as the
        /// article and framework-contract steps read them. messages: the licence messages of the
        /// caller, written to the run-time log.
        /// </summary>
        public void Execute(IDbConnection conn, IDbTransaction trans, IProgress<ModelExecutionProgressReport> progress, short manId, int what, List<TrackMessage> messages, bool reIndex)
        {
            var report = new ModelExecutionProgressReport(Constants.DisModelNames.DisModelExecuteTotal, Steps);
            var started = conn.LogStart(trans, manId, Constants.DisModelNames.DisModelExecuteTotal);

            var licStarted = conn.LogStart(trans, manId, Constants.DisModelNames.DisModelExecuteLicense);
            foreach (var message in messages ?? new List<TrackMessage>())
                conn.LogMemo(trans, manId, Constants.DisModelNames.DisModelExecuteLicense, licStarted, $"{message.Message} {message.Period}".Trim());
            conn.LogEnde(trans, manId, Constants.DisModelNames.DisModelExecuteLicense, licStarted);

            var manConfig = MandantPropertiesData.GetConfig(conn, trans, manId);
            Report(progress, report);

            var artikel = DisArtikelDataHelper.PrepareArtikel(conn, trans, manId, manConfig, what).ToList();
            DisArtikelStatistikData.SyncProConfig(conn, trans, manId, what);
            Report(progress, report);

            new LagerbestandZukunft().CalculateParallel(conn, trans, manId);
            Report(progress, report);

            var artikelItems = artikel.GroupBy(a => $"{a.Artikelnummer.Trim()}:{a.AuspraegungID}".ToLower()).ToDictionary(g => g.Key, g => g.First());
            var hierarchie = new HierarchieManager();
            hierarchie.PrepareAuftrage(conn, trans, manId, manConfig, artikelItems);
            hierarchie.SaveResults(conn, trans, manId);
            Report(progress, report);

            var bedarfe = new BedarfManager();
            bedarfe.FillBedarfeV2Parallel(conn, trans, manId, hierarchie.AuftraegeManager.ResultAuftraege, artikelItems);
            bedarfe.SaveResults(conn, trans, manId);
            Report(progress, report);

            if (reIndex)
            {
                foreach (var table in new[] { "abaDisArtikel", "abaDisLagerbestandZukunft", "abaDisAutoDispoHierarchie", "abaDisBedarf" })
                    conn.Execute($"ALTER INDEX ALL ON {table} REORGANIZE", transaction: trans, commandTimeout: 0);
            }
            Report(progress, report);

            conn.LogEnde(trans, manId, Constants.DisModelNames.DisModelExecuteTotal, started);
        }

        private static void Report(IProgress<ModelExecutionProgressReport> progress, ModelExecutionProgressReport report)
        {
            report.Increment();
            progress?.Report(report);
        }
    }

    /// <summary>
    /// Empties the work tables that a preparation run fills again, before the run.
    /// </summary>
    public static class DisJobData
    {
        public static void ClearTables(IDbConnection conn, IDbTransaction trans)
        {
            foreach (var table in new[] { "abaDisBedarf", "abaDisAutoDispoHierarchie", "abaDisLagerbestandZukunft" })
                conn.Execute($"delete from {table}", transaction: trans, commandTimeout: 0);
        }
    }
}
