/*
 * Assigns a supplier to one article variant at one location in the per-user disposition data,
 * either as a plain supplier or as the main supplier, with an optional special unit price.
 * "_Method" selects one of four variants. The article number, variant id, location and supplier go
 * unchanged to DisArtikelStatistikBenutzer, and the price variants follow the supplier call with
 * SetEinzelpreis. Validation and call errors surface through cancel and cancelMessage.
 */
using System;
using belnetor.Sage100.Wawi.Disposition.BusinessProcess;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoSetLieferant : MacroProcessBase
    {
        protected override string Name => "DispoSetLieferant";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var method = ConversionHelper.ToString(parameters.TryGetItem("_Method")?.Value);
                var artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer")?.Value);
                var auspraegungid = ConversionHelper.ToInt32(parameters.TryGetItem("_AuspraegungId")?.Value);
                var standort = ConversionHelper.ToString(parameters.TryGetItem("_Standort")?.Value);
                var lieferant = ConversionHelper.ToString(parameters.TryGetItem("_Lieferant")?.Value);
                var menge = ConversionHelper.ToDecimal(parameters.TryGetItem("_Menge")?.Value);

                // Starts at 0 and is filled from "_Einzelpreis" only in the two special-price
                // cases, which are also the only ones that pass it on.
                decimal einzelpreis = 0;

                // The checks run after every conversion above, so a conversion failure is reported
                // before these messages.
                if (string.IsNullOrEmpty(method)) throw new ArgumentNullException($"Paramenter '_Method' nicht initialisiert.");
                if (string.IsNullOrEmpty(artikelnummer)) throw new ArgumentNullException($"Paramenter '_Artikel' nicht initialisiert.");
                if (string.IsNullOrEmpty(standort)) throw new ArgumentNullException($"Paramenter '_Standort' nicht initialisiert.");
                if (string.IsNullOrEmpty(lieferant)) throw new ArgumentNullException($"Paramenter '_Lieferant' nicht initialisiert.");
                // The raw parameter value is checked rather than the converted decimal, so
                // "_Menge" must be present and non-empty.
                if (string.IsNullOrEmpty(parameters.TryGetItem("_Menge")?.Value)) throw new ArgumentNullException($"Paramenter '_Menge' nicht initialisiert.");

                // An unknown method name matches no case, makes no call and still reports success.
                switch (method)
                {
                    case "SetLieferant":
                        // Sets the supplier without the main-supplier designation. The variant id
                        // is passed as converted and is not validated here.
                        DisArtikelStatistikBenutzer.SetLieferant(Mandant, artikelnummer, auspraegungid, standort, lieferant);
                        break;

                    case "SetHauptlieferant":
                        DisArtikelStatistikBenutzer.SetLieferantHauptlieferant(Mandant, artikelnummer, auspraegungid, standort, lieferant);
                        break;

                    case "SetLieferantSonderpreis":
                        // The price is read only for this method. It is stored after the supplier
                        // call, for the same article, variant and location.
                        einzelpreis = ConversionHelper.ToDecimal(parameters.TryGetItem("_Einzelpreis")?.Value);
                        DisArtikelStatistikBenutzer.SetLieferant(Mandant, artikelnummer, auspraegungid, standort, lieferant);
                        DisArtikelStatistikBenutzer.SetEinzelpreis(Mandant, artikelnummer, auspraegungid, standort, einzelpreis);
                        break;

                    case "SetHauptlieferantSonderpreis":
                        // Same order as the plain special-price case: the main supplier is set
                        // first, then the unit price.
                        einzelpreis = ConversionHelper.ToDecimal(parameters.TryGetItem("_Einzelpreis")?.Value);
                        DisArtikelStatistikBenutzer.SetLieferantHauptlieferant(Mandant, artikelnummer, auspraegungid, standort, lieferant);
                        DisArtikelStatistikBenutzer.SetEinzelpreis(Mandant, artikelnummer, auspraegungid, standort, einzelpreis);
                        break;
                }


                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (System.Exception ex)
            {
                // The parameters are returned unchanged, and the exception text becomes the cancel
                // message.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
