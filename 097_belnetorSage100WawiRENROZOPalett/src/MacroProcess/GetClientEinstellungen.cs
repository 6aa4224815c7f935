/*
 * Collects the printer, report, scale and storage-place settings of the current user's client and
 * returns them as named parameters. The client name comes from the logged-in user, not from the
 * input. The four values are picked from one property query by Eigenschaft number. Only non-empty
 * values are written back, so values the caller already placed in the parameters survive when a
 * setting is missing.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    public class GetClientEinstellungen : MacroProcessBase
    {
        protected override string Name
        {
            get { return "GetClientEinstellungen"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                string clientname = Mandant.Benutzer.GetClientName(Mandant);

                // Logen aus der Datenbank lesen
                var eigens = EigenschaftData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, clientname, "abaEigenschaften");
                // The 3901 entry is matched without a Bereich condition, so whichever 3901 row the
                // query returns first is used.
                string drucker = eigens.FirstOrDefault(e => e.Eigenschaft == 3901)?.Wert;
                string bericht = eigens.FirstOrDefault(e => e.Eigenschaft == 3903 && e.Bereich == clientname)?.Wert;
                string waage = eigens.FirstOrDefault(e => e.Eigenschaft == 3904 && e.Bereich == clientname)?.Wert;
                string lagerplatz = eigens.FirstOrDefault(e => e.Eigenschaft == 3902 && e.Bereich == clientname)?.Wert;


                parameters.SetParameter("ClientName", clientname);
                // IsNullOrEmpty skips both null and empty strings, which leaves any incoming
                // Lagerplatz untouched; the same rule applies to the three checks below.
                if (!string.IsNullOrEmpty(lagerplatz))
                {
                    parameters.SetParameter("Lagerplatz", lagerplatz);
                }
                if (!string.IsNullOrEmpty(drucker))
                {
                    parameters.SetParameter("Drucker", drucker);
                }
                if (!string.IsNullOrEmpty(bericht))
                {
                    parameters.SetParameter("Bericht", bericht);
                }
                if (!string.IsNullOrEmpty(waage))
                {
                    parameters.SetParameter("Waage", waage);
                }

                return parameters;

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        protected override void Prepare()
        {

        }
    }
}
