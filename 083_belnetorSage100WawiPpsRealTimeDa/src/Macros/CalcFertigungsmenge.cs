/*
 * Looks up the production quantity of one production order record and hands it back to the caller
 * as the parameter Fertigungsmenge. Execute reads the record ID from FaBelegSource, and
 * GetFertigungsmenge queries ELBELORPpsFaBelege on the client's main device. Any exception on the
 * way ends as cancel = true with its message.
 */
namespace belnetor.Sage100.Wawi.Pps.RealTimeData.Macros
{
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;

    using System;
    using belnetor.Sage100.Integration.Data;
    using Renlarex.OfficeLine.Data.Entities.Main;
    using belnetor.Sage100.Wawi.Pps.BusinessLogic;
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.Wawi.Pps.RealTimeData.Properties;

    public class CalcFertigungsmenge : MacroProcessBase
    {
        protected override string Name => "CalcFertigungsmenge";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Both outputs are cleared first, so a successful run reports no cancel even if
                // the caller passed other values in.
                cancel = false;
                cancelMessage = string.Empty;

                int FaBelSrc = parameters.TryGetItem("FaBelegSource").Value.ToInt32();
                decimal Menge = this.GetFertigungsmenge(FaBelSrc);

                // The quantity is written into the same collection that is returned, so the caller
                // reads it from there.
                parameters.SetParameter("Fertigungsmenge", Menge);
              
            }
            catch (Exception exc)
            {
                cancel = true;
                cancelMessage = exc.Message;
            }

            return parameters;
        }

        /// <summary>
        /// QueryFirstOrDefault&lt;decimal&gt; yields 0 when no row matches, so an unknown BelID gives
        /// quantity 0 rather than an error.
        /// </summary>
        private decimal GetFertigungsmenge(int BelID)
        {
            try
            {
                string sql = "SELECT Fertigungmenge FROM ELBELORPpsFaBelege WHERE BelID = @BelID";

                var p = new
                {
                    BelID = BelID
                };

                decimal res = GenericDeviceDapper.QueryFirstOrDefault<decimal>(
                     this.Mandant.MainDevice,
                    sql, p);

                return res;

            }
            catch (Exception exc)
            {
                // Only the message is carried on; Execute catches this and copies it into
                // cancelMessage.
                throw new Exception(exc.Message);
            }

        }

        /// <summary>
        /// The prepare.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
