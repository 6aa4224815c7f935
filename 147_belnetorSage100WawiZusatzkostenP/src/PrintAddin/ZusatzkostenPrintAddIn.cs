/*
 * Print add-in for the additional-cost tables: it checks that abaTblPrintZusatzkosten and
 * abaTblPrintZusatzkostenSplit exist and clears their data through the base class helpers.
 */
using System;
using DAO;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin
{
    public class ZusatzkostenPrintAddIn : PrintAddInBase
    {
        /// <summary>
        /// Once this is true, ValidateTables skips the existence checks.
        /// </summary>
        private bool _tablesValidated;

        public ZusatzkostenPrintAddIn(Mandant man, Database dbTarget)
            : base(man, dbTarget)
        {
            this._tablesValidated = false;
        }

        public override bool TablesValidated
        {
            get { return this._tablesValidated; }

            set { this._tablesValidated = value; }
        }

        public override bool ValidateTables()
        {
            if (!_tablesValidated)
            {
                PrintTableExists("abaTblPrintZusatzkosten");
                PrintTableExists("abaTblPrintZusatzkostenSplit");
                // The tables count as present only when MissingPrintTables is empty after both
                // checks.
                if (string.IsNullOrEmpty(MissingPrintTables))
                    _tablesValidated = true;
                else
                {
                    _tablesValidated = false;
                    return _tablesValidated;
                }
            }
            return true;
        }

        /// <summary>
        /// An exception is logged and not rethrown. If clearing the first table throws, the second
        /// is not cleared.
        /// </summary>
        public override void ClearAllPrintTableData()
        {
            try
            {
                ClearPrintTableData("abaTblPrintZusatzkosten");
                ClearPrintTableData("abaTblPrintZusatzkostenSplit");
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
    }
}
