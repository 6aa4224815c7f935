/*
 * Imports batch XML from a given path for the current client in a single helper call. A named
 * semaphore is held around the call, which keeps this job's runs from overlapping. The progress
 * meter is set to one step because the helper handles the whole path at once.
 */
using belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML;
using belnetor.Sage100.Integration;
using NLog;
using Renlarex.Core.MultiUser;
using belnetor.Sage100.Wawi.ChargenXML.Jobs.Properties;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.ChargenXML.Jobs
{
    public class ChargeXMLImportJob : PrepareExecuteProcessBase
    {
        #region Consts

        public const string SemphoreXmlImport = "Chargen XML-Import";

        private readonly string _importPath;

        private static readonly NLog.Logger logger = LogManager.GetCurrentClassLogger();

        #endregion

        #region Constructors
        /// <summary>
        /// With this constructor the import path stays null and is passed to the helper unchanged.
        /// </summary>
        public ChargeXMLImportJob(Mandant man) : base(man)
        {
        }

        public ChargeXMLImportJob(Mandant man, string importPath) : base(man)
        {
            _importPath = importPath;
        }
        #endregion

        #region Overrides

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreXmlImport, SemaphoreLockMode.Standard))
            {
                Message.DoMeterInit(Resources.InfoProcessingImportChargen, 1);

                var helper = new ChargeXMLHelper(Mandant);
                helper.Import(_importPath, Message);

                Message.DoMeterUpdate();
                Message.DoMeterRemove();
            }
        }

        public override void Prepare()
        {

        }
        #endregion
    }
}
