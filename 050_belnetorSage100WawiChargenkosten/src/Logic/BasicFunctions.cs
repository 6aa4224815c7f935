/*
 * Two static entry points for batch costs of a client (Mandant). The first recalculates purchase
 * batch prices for exactly one document by passing an ID range that starts and ends at that
 * document. The second only builds a query text and does not run it.
 */
using System;
using System.Text;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    public static class BasicFunctions
    {
        public static int RecalculateBelegChargenpreisEinkauf(Mandant man, int belId)
        {
            try
            {
                var config = new KostenConfig(man);
                var mgr = new BelegKostenManager(man, config);
                // The manager was just created, so CalcChargenMitBestandOnly still holds its
                // default false here.
                var options = new Helper.RecalcOptions
                {
                    NurChargenMitBestand = mgr.CalcChargenMitBestandOnly,
                    RecalcChargenkostenEinkauf = true,
                    BelIdVon = belId,
                    BelIdBis = belId
                };
                return mgr.RecalculateChargenpreisEinkauf(options);
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
        }

        public static string GetBestandChargen(Mandant man)
        {
            var sSQLQuery = new StringBuilder();
            // The query selects ArtCharge from the stock view, filtered by the client id.
            sSQLQuery = new StringBuilder(string.Format("SELECT ArtCharge FROM abaVwChargenBestandForKosten WHERE Mandant = {0}", man.Id));

            return sSQLQuery.ToString();
        }
    }
}
