/*
 * Reads the stored printer, report, scale and storage-place settings for a client name passed in
 * by the caller and hands them back as named parameters. All four values come from one property
 * query for that client and are matched by their Eigenschaft numbers, the same numbers that
 * SaveClientEinstellungen writes.
 */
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
    class ClientEinstellungeAktualisieren : MacroProcessBase
    {
        protected override string Name
        {
            get { return "ClientEinstellungeAktualisieren"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            string clientname = ConversionHelper.ToString(parameters.TryGetItem("ClientName").Value);

            // Logen aus der Datenbank lesen
            var eigens = EigenschaftData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, clientname, "abaEigenschaften");
            // Unlike the other three lookups, the 3901 match does not check Bereich, so the first
            // 3901 row in the query result is taken.
            string drucker = eigens.FirstOrDefault(e => e.Eigenschaft == 3901)?.Wert;
            string bericht = eigens.FirstOrDefault(e => e.Eigenschaft == 3903 && e.Bereich == clientname)?.Wert;
            string waage = eigens.FirstOrDefault(e => e.Eigenschaft == 3904 && e.Bereich == clientname)?.Wert;
            string lagerplatz = eigens.FirstOrDefault(e => e.Eigenschaft == 3902 && e.Bereich == clientname)?.Wert;

            // All five parameters are set even when a lookup found nothing, so a missing setting
            // arrives as null instead of keeping an earlier value.
            parameters.SetParameter("ClientName", clientname);
            parameters.SetParameter("Lagerplatz", lagerplatz);
            parameters.SetParameter("Drucker", drucker);
            parameters.SetParameter("Bericht", bericht);
            parameters.SetParameter("Waage", waage);
            return parameters;
        }

        protected override void Prepare()
        {

        }
    }
}
