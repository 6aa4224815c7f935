/*
 * Fills and maintains the report-engine temp tables "AbaPrintZusatzkosten" and
 * "AbaPrintZusatzkostenSplit" for a document's additional costs. PrintAbfBelegZusatzkosten wraps a
 * PrintEngineBelegAbf built for either a document or a document position. Its Prepare method turns
 * each cost item, and each of its split items, into save commands, then runs all item commands
 * before all split commands. PrintHelper gives the clear and update steps for both tables. Every
 * step is skipped when the engine reports that the report engine is not used.
 */
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintEngine
{
    using Sage100.Integration.Logging;

    public class PrintAbfBelegZusatzkosten
    {
        private OfficeLine.Integration.Print.PrintEngineBelegAbf _printEngine;
        public OfficeLine.Integration.Print.PrintEngineBelegAbf PrintEngine
        {
            get
            {
                return _printEngine;
            }
        }

        /// <summary>
        /// Commands are collected first and run in two batches. These lists are not cleared within
        /// Prepare.
        /// </summary>
        private List<Renlarex.OfficeLine.Data.IGenericCommand> _cmdZkItem = new List<Renlarex.OfficeLine.Data.IGenericCommand>();
        private List<Renlarex.OfficeLine.Data.IGenericCommand> _cmdZkSplitItem = new List<Renlarex.OfficeLine.Data.IGenericCommand>();

        public PrintAbfBelegZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, int infodruckId, DateTime infodruckDatum, int printId, bool prepareInfoDruck, List<string> usedSubDataSources, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belegPosition)
        {
            _printEngine = new belnetor.OfficeLine.Integration.Print.PrintEngineBelegAbf(man, infodruckId, infodruckDatum, printId, prepareInfoDruck, usedSubDataSources, belegPosition);
        }

        public PrintAbfBelegZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, int infodruckId, DateTime infodruckDatum, int printId, bool prepareInfoDruck, List<string> usedSubDataSources, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            _printEngine = new belnetor.OfficeLine.Integration.Print.PrintEngineBelegAbf(man, infodruckId, infodruckDatum, printId, prepareInfoDruck, usedSubDataSources, beleg);
        }

        #region main methods
        public void Prepare(Entities.ZusatzkostenCollection zk)
        {
            // When the report engine is not in use, nothing is registered or written.
            if (!this._printEngine.PrintByReportEngine()) return;
            
            // The data sources are registered only when there is at least one cost item. An empty
            // collection adds no source and writes no rows.
            if (zk.Count > 0) this._printEngine.AddUseDatasources("AbaPrintZusatzkosten");
            if (zk.Count > 0) this._printEngine.AddUseDatasources("AbaPrintZusatzkostenSplit");

            // The condition `!(i > Count - 1)` is the same as `i < Count`. With 0 items the loop
            // body never runs.
            for (int iZk = 0; !(iZk > (zk.Count - 1)); iZk++)
            {
                Entities.ZusatzkostenItem szkItem = zk[iZk];

                this._cmdZkItem.Add(DataAccess.SqlPrintZusatzkostenItem.SaveCommand(szkItem, this._printEngine));

                for (int iZkSplit = 0; !(iZkSplit > (szkItem.ZusatzkostenSplit.Count - 1)); iZkSplit++)
                {
                    Entities.ZusatzkostenSplitItem zkSplit = szkItem.ZusatzkostenSplit[iZkSplit];

                    this._cmdZkSplitItem.Add(DataAccess.SqlPrintZusatzkostenSplitItem.SaveCommand(zkSplit, this._printEngine));
                }
            }

            try
            {
                // Item rows are written before split rows, keeping the batch order of the two
                // lists.
                this._printEngine.ExecuteCommandList(this._cmdZkItem);
                this._printEngine.ExecuteCommandList(this._cmdZkSplitItem);
            }
            catch (Exception ex) {
                // The exception is logged here and rethrown unchanged, so the caller still sees
                // the failure.
                TraceLog.LogException(ex);
                throw; 
            }
        }
        #endregion
    }

    public static class PrintHelper
    {
        public static void InitializeTempTables(OfficeLine.Integration.Print.PrintEngineBelegAbf printEngine)
        {
            if (!printEngine.PrintByReportEngine()) return;

            // Both tables are cleared through the engine whenever the report engine is in use.
            printEngine.ClearPrintTableData("AbaPrintZusatzkosten");
            printEngine.ClearPrintTableData("AbaPrintZusatzkostenSplit");
        }

        public static void UpdateTempTables(OfficeLine.Integration.Print.PrintEngineBelegAbf printEngine)
        {
            if (!printEngine.PrintByReportEngine()) return;

            // The same two tables are updated in place instead of being cleared.
            printEngine.UpdatePrintTableData("AbaPrintZusatzkosten"); 
            printEngine.UpdatePrintTableData("AbaPrintZusatzkostenSplit");
        }
    }
}
