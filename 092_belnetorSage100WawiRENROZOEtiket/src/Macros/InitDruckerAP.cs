/*
 * Looks up the printer configured for a workplace via EtikettierungHelper.GetDruckerArbeitsplatz.
 * The result is stored in pDrucker, the parameter that EtikettierungStart reads.
 */
using belnetor.Sage100.Integration;
using Renlarex.Core.Log;
using Renlarex.Core.Tools;
using Renlarex.Office.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Shared.RealTimeData.Models;
using Renlarex.OfficeLine.Shared.RealTimeData.ResultObject;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.RealTimeData.Macros
{
    public class InitDruckerAP : MacroProcessBase
    {
        protected override string Name { get { return "InitDruckerAP"; } }

        /*     
        Techn. Felder:
        Name:                       < Datentyp >            Mussfeld    Wert/Beschreibung
        InitDruckerAP:
        pArbeitsplatz               < Text[25] >            Ja          Aktueller Arbeitsplatz
        */

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "pArbeitsplatz")) throw new ArgumentNullException("pArbeitsplatz");

                string _Drucker = EtikettierungHelper.GetDruckerArbeitsplatz(Mandant, ConversionHelper.ToString(parameters.TryGetItem("pArbeitsplatz").Value));

                // A null or blank result leaves pDrucker as it was, so a printer already set by
                // the caller is kept rather than cleared.
                if (!string.IsNullOrWhiteSpace(_Drucker)) parameters.SetParameter("pDrucker", _Drucker);

                return parameters;
            }
            catch (Exception exp)
            {
                // Errors from the lookup cancel the step with the exception message, and pDrucker
                // is left untouched.
                cancel = true;
                cancelMessage = exp.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
