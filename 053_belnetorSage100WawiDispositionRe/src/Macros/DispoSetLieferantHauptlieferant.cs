/*
 * Makes the given supplier the main supplier for one article variant at one location through
 * DisArtikelStatistikBenutzer.SetLieferantHauptlieferant. It performs the same call and the same
 * field checks as the "SetHauptlieferant" branch of DispoSetLieferant, without needing a "_Method"
 * parameter. Errors are reported through cancel and cancelMessage, and the parameters are returned
 * unchanged.
 */
using System;
using belnetor.Sage100.Wawi.Disposition.BusinessProcess;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoSetLieferantHauptlieferant : MacroProcessBase
    {
        /// <summary>
        /// Reports the macro's own name.
        /// </summary>
        protected override string Name => "DispoSetLieferantHauptlieferant";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer")?.Value);
                // "_AuspraegungId" is converted but never checked, unlike the string fields
                // validated below.
                var auspraegungid = ConversionHelper.ToInt32(parameters.TryGetItem("_AuspraegungId")?.Value);
                var standort = ConversionHelper.ToString(parameters.TryGetItem("_Standort")?.Value);
                var lieferant = ConversionHelper.ToString(parameters.TryGetItem("_Lieferant")?.Value);
                var menge = ConversionHelper.ToDecimal(parameters.TryGetItem("_Menge")?.Value);

                if (string.IsNullOrEmpty(artikelnummer)) throw new ArgumentNullException($"Paramenter '_Artikel' nicht initialisiert.");
                if (string.IsNullOrEmpty(standort)) throw new ArgumentNullException($"Paramenter '_Standort' nicht initialisiert.");
                if (string.IsNullOrEmpty(lieferant)) throw new ArgumentNullException($"Paramenter '_Lieferant' nicht initialisiert.");
                // "_Menge" must be present and non-empty in its raw form, even though it is not
                // passed to the call.
                if (string.IsNullOrEmpty(parameters.TryGetItem("_Menge")?.Value)) throw new ArgumentNullException($"Paramenter '_Menge' nicht initialisiert.");

                // This is the macro's only write. If it throws, the catch below turns the
                // exception into a cancel.
                DisArtikelStatistikBenutzer.SetLieferantHauptlieferant(Mandant, artikelnummer, auspraegungid, standort, lieferant);

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (System.Exception ex)
            {
                // Any conversion, validation or supplier-update error ends here, and its message
                // is handed back as the cancel message.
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
