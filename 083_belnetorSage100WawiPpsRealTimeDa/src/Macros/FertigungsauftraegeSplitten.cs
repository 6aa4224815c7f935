/*
 * Builds numbered proposals for splitting one production order, either into a given count of equal
 * parts or into parts of a given size. Execute reads the order ID, count, size and the name of the
 * changed field from the parameters. It then loads the order's quantity and planned start and end
 * dates and picks the case from _Method. Each proposal is a FertigungsauftraegeVorschlag with the
 * same order ID and dates, and from number 2 on they are added to the returned parameters. Any
 * exception sets cancel and its message.
 */
using System;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.Pps.BusinessLogic;
using Renlarex.OfficeLine.Data.DataCollection;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Entities.Main;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Pps.RealTimeData.Properties;

namespace belnetor.Sage100.Wawi.Pps.RealTimeData.Macros
{
    /// <summary>
    /// Holds one split proposal: its running number starting at 1, the order it comes from, the
    /// planned dates and the quantity for that part. All values are set once through the
    /// constructor.
    /// </summary>
    public class FertigungsauftraegeVorschlag : Renlarex.Core.Data.DataContainer
    {
        #region Eigenschaften

        public int Nummer { get; set; }
        public int BelID { get; set; }

        public DateTime Starttermin { get; set; }
        public DateTime Endtermin { get; set; }
        public decimal Fertigungmenge { get; set; }

        #endregion
        #region Co

        public FertigungsauftraegeVorschlag(int nummer, int belID, DateTime starttermin, DateTime endtermin, decimal fertigungmenge)
        {
            this.Nummer = nummer;
            this.BelID = belID;
            this.Starttermin = starttermin;
            this.Endtermin = endtermin;
            this.Fertigungmenge = fertigungmenge;
        }
        #endregion
    }
    public class FertigungsauftraegeSplitten : MacroProcessBase
    {
        protected override string Name => "FertigungsauftraegeSplitten";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            FertigungsauftragManager ferAufBuss = new FertigungsauftragManager();
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                List<FertigungsauftraegeVorschlag> Vorschlaege = new List<FertigungsauftraegeVorschlag>();

               int iBelID = parameters.TryGetItem("_BelID").Value.ToInt32();
               decimal dMengeTeilen = parameters.TryGetItem("_MengeTeilen").Value.ToDecimal();
               decimal dMengeJeAuftrag = parameters.TryGetItem("_MengeJeAuftrag").Value.ToDecimal();
               string strMethod = parameters.TryGetItem("_Method").Value;

               // Reads the quantity and planned dates of the order. If no row matches, member
               // access on the null result throws and the outer catch cancels.
               var p = new {BelID = iBelID};
               dynamic boFaBeleg = GenericDeviceDapper.QueryFirstOrDefault<dynamic>(
                    this.Mandant.MainDevice,
                   "SELECT Fertigungmenge, SollStarttermin, SollEndtermin FROM ELBELORPpsFaBelege WHERE BelID = @BelID", p);

               // A NULL in any of these columns makes its cast throw, which cancels.
               decimal dMengetmp = (decimal)boFaBeleg.Fertigungmenge;
               DateTime dSollStarttermin = (DateTime)boFaBeleg.SollStarttermin;
               DateTime dSollEndtermin = (DateTime)boFaBeleg.SollEndtermin;

                // Any other method name adds no proposals and returns the parameters with cancel
                // false.
                switch (strMethod)
                {
                    case "MengeTeilenAfterUpdate":
                        {
                            dMengeJeAuftrag = 0;

                            // This is decimal division: 100 split into 4 gives 25 per part, and
                            // into 3 gives 33.33…. A count of 0 throws and the outer catch
                            // cancels.
                            decimal dFertigungsmenge = dMengetmp / dMengeTeilen;
                            FertigungsauftraegeVorschlag favTeilen = new FertigungsauftraegeVorschlag(1, iBelID, dSollStarttermin, dSollEndtermin, dFertigungsmenge);
                            Vorschlaege.Add(favTeilen);

                            // Numbering starts at 2 and runs up to the count. A count of 4 adds
                            // numbers 2, 3 and 4.
                            for (int i = 2; i <= dMengeTeilen; i++)
                            {
                                // A failure here sets cancel, but the loop goes on with the next
                                // number and nothing resets cancel afterwards.
                                try
                                {
                                    FertigungsauftraegeVorschlag fav = new FertigungsauftraegeVorschlag(i, iBelID, dSollStarttermin, dSollEndtermin, dFertigungsmenge);
                                    parameters.Add(fav);
                                }
                                catch (Exception ex)
                                {
                                    cancel = true;
                                    cancelMessage = ex.Message;
                                }
                            }

                            break;
                        }
                    case "MengeJeAuftragAfterUpdate":
                        {
                            // The count parameter plays no part in this case; the count comes from
                            // dividing the order quantity by the size.
                            dMengeTeilen = 0;

                            // For example, 100 at 30 per order gives 3.33…, so the loop adds
                            // numbers 2 and 3; 100 at 25 gives 4 and adds 2, 3 and 4. Each proposal
                            // carries the full quantity per order. A quantity of 0 throws and cancels.
                            decimal dAnz = dMengetmp / dMengeJeAuftrag;
                            FertigungsauftraegeVorschlag favJeAuftrag = new FertigungsauftraegeVorschlag(1, iBelID, dSollStarttermin, dSollEndtermin, dMengeJeAuftrag);
                            Vorschlaege.Add(favJeAuftrag);

                            for (int i = 2; i <= dAnz; i++)
                            {
                                // Same handling as in the count case: a failed add sets cancel and
                                // the loop continues.
                                try
                                {
                                    FertigungsauftraegeVorschlag fav = new FertigungsauftraegeVorschlag(i, iBelID, dSollStarttermin, dSollEndtermin, dMengeJeAuftrag);
                                    parameters.Add(fav);
                                }
                                catch (Exception ex)
                                {
                                    cancel = true;
                                    cancelMessage = ex.Message;
                                }
                            }

                            break;
                        }
                }               
            }
            catch (Exception exc)
            {
                cancel = true;
                cancelMessage = exc.Message;
            }
            return parameters;
        }

        /// <summary>
        /// The prepare.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
