/*
 * Collects several production order records by ID and passes them to
 * FertigungsauftragManager.ZusammenfassenFA, together with an article number, three flags, a
 * planned start date and a quantity. Execute parses the inputs, and GetFaBelege loads one Beleg
 * per ID. Any exception, whether from parsing, loading or the manager call, sets cancel with its
 * message.
 */
using System;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;

using belnetor.Sage100.Wawi.Pps.BusinessLogic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Wawi.Pps.RealTimeData.Macros
{
    public class FertigungsauftraegeZusammenfassen : MacroProcessBase
    {
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            FertigungsauftragManager ferAufBuss = new FertigungsauftragManager();

           try
            {
                cancel = false;
                cancelMessage = string.Empty;

                List<int> iLstBelIDs = new List<int>();
                string strBelIDs = parameters.TryGetItem("BelIDs").Value.FormatUnQuoted();
                // BelIDs is a comma-separated list such as 12,14,20. An empty entry, as in 12,,14,
                // makes int.Parse throw, which cancels before anything is loaded.
                iLstBelIDs.AddRange(strBelIDs.Split(',').Select(int.Parse));

                // Only the part before the first semicolon is used, so A100;B200 gives A100.
                string compartNo = ConversionHelper.ToString(parameters.TryGetItem("Artikelnummer").Value.Split(';').FirstOrDefault().FormatUnQuoted());

                // The three flags go to the manager in a different order than they are read here:
                // FaSofortEinlasten, then UnterauftraegeErzeugen, then alteFaBeenden.
                bool blnAltFaBeenden = parameters.TryGetItem("alteFaBeenden").Value.ToBoolean();
                bool blnUntervertraegeErzeugen = parameters.TryGetItem("UnterauftraegeErzeugen").Value.ToBoolean();
                bool blnFaSofortEinlasten = parameters.TryGetItem("FaSofortEinlasten").Value.ToBoolean();
                DateTime sollStarttermin = parameters.TryGetItem("Sollstarttermin").Value.ToDateTime();
                decimal fertigungsmenge = parameters.TryGetItem("Fertigungsmenge").Value.ToDecimal();
                List<Beleg> fADC = GetFaBelege(this.Mandant, iLstBelIDs);

                ferAufBuss.ZusammenfassenFA(this.Mandant, compartNo, fADC, blnFaSofortEinlasten,blnUntervertraegeErzeugen,blnAltFaBeenden,sollStarttermin,fertigungsmenge);

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception exc)
            {
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }
       
        /// <summary>
        /// Loads the records in the order of the IDs given and hands the list on as is. A repeated
        /// ID is loaded again as a separate Beleg.
        /// </summary>
        public List<Beleg> GetFaBelege(Mandant man, List<int> FaBelIds)
        {
            List<Beleg> lstFaBele = new List<Beleg>();
            foreach (int iBelId in FaBelIds)
            {
                Beleg fABele = new Beleg(man);
                fABele.Load(iBelId);
                lstFaBele.Add(fABele);
            }
            return lstFaBele;
        }
        #region Overrides of MacroProcessBase

        protected override string Name => "Fertigungsaufträge zusammenfassen";

        #endregion

        /// <summary>
        /// The prepare.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
