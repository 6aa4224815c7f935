/*
 * Exports batch data as XML for each key row that a caller-named table or view holds for the
 * current client. Execute holds a job-wide named semaphore for the whole run and checks the table
 * or view name. It then loads the key rows filtered by client id. For each key it takes a per-key
 * semaphore and builds the batch node tree through one shared helper. The helper's Export is
 * called only when that whole tree carries no errors.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using NLog;
using Renlarex.Core.MultiUser;
using belnetor.Sage100.Wawi.ChargenXML.Jobs.Properties;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.ChargenXML.Jobs
{
    public class ChargeXMLExportJob : PrepareExecuteProcessBase
    {
        #region Consts

        public const string SemphoreXmlExport = "Chargen XML-Export";

        private readonly string _tableView;
        private readonly bool _startImport;

        private static readonly NLog.Logger logger = LogManager.GetCurrentClassLogger();

        #endregion

        #region Constructors
        public ChargeXMLExportJob(Mandant man, string tableView, bool startImport) : base(man)
        {
            _tableView = tableView;
            _startImport = startImport;
        }
        #endregion

        #region Overrides

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreXmlExport, SemaphoreLockMode.Standard))
            {
                var helper = new ChargeXMLHelper(Mandant);
                // The name is joined into the SQL text rather than passed as a parameter, so only
                // word characters, dots and square brackets are allowed; for example
                // "dbo.[Chargen]" passes, while "x; drop" fails on the semicolon and space.
                if (_tableView == null || !Regex.IsMatch(_tableView, @"^[\w\.\[\]]+$"))
                    throw new ArgumentException("Ungültiger Tabellen- oder Sichtname.", "tableView");
                var sql = "select * from " + _tableView + " where Mandant = @mandant";
                
                var keys = Mandant.MainDevice.Query<ChargenXmlKey>(sql, new {mandant = Mandant.Id}).ToList();
                Message.DoMeterInit(Resources.InfoProcessingExportChargen, keys.Count);

                foreach (var key in keys)
                {
                    using (var keySemaphore = Mandant.MultiUserServiceMain.AquireSemaphore(key.CollectionKey, SemaphoreLockMode.Standard))
                    {
                        // A key already locked elsewhere is skipped without raising an error.
                        if(keySemaphore.Failed) continue;

                        var node = helper.GetChargeNode(key.Artikelnummer, key.AuspraegungId, key.Charge);

                        if (!ValidateExport(node)) continue;

                        // One helper instance serves every key, so errors left from the previous
                        // key are cleared before this key is exported.
                        helper.Errors.Clear();
                        
                        helper.Export(key, Message, _startImport);
                    }

                    Message.DoMeterUpdate();
                }
                
                Message.DoMeterRemove();
            }
        }

        public override void Prepare()
        {
            
        }

        #endregion

        /// <summary>
        /// Walks the node and every nested batch recursively; a null node or any error anywhere in
        /// the tree rejects the entire export.
        /// </summary>
        private bool ValidateExport(ChargeNode chargeNode)
        {
            if (chargeNode == null) return false;

            if (chargeNode.Errors.Any()) return false;

            if ((from child in chargeNode.NestedChargen select ValidateExport(child)).Any(valid => !valid))
            {
                return false;
            }

            return true;
        }
    }
}
