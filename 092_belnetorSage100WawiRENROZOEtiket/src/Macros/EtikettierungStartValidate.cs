/*
 * Runs before labelling starts and checks whether a document may be released on a workplace. It
 * asks EtikettierungManager.StartValidate and, if the answer is no, cancels with a message that
 * names the workplace. Missing parameters and exceptions from the check also cancel, using the
 * exception text. Execute itself never changes the parameters.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Dal;
using Renlarex.Core.Data;
using Renlarex.Core.Log;
using Renlarex.Core.Tools;
using Renlarex.Core.Tools.LogHelper;
using Renlarex.Custom.Common.Core.DataContracts;
using Renlarex.Office.Data.DataContracts;
using Renlarex.Office.Engine;
using Renlarex.OfficeLine.Common.DataContracts;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Shared.RealTimeData.Models;
using Renlarex.OfficeLine.Shared.RealTimeData.ResultObject;
using Renlarex.Shared.RealTimeData.Common;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.RENROZO;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.RealTimeData.Macros
{
    public class EtikettierungStartValidate : MacroProcessBase
    {
        protected override string Name { get { return "EtikettierungStartValidate"; } }

        /*
        Verwendete Techn. Felder:
        Name:                       < Datentyp >            Mussfeld    Wert/Beschreibung
        Etikettierung-EtikettierungStartValidate
        pBelId                      < Int[24] >             Ja          gültige Fert.Auf.'die die Position beinhaltet
        pArbeitsplatz               < Text[25] >            Ja          Aktueller Arbeitsplatz     
        */

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Both values are required because StartValidate needs the workplace and the
                // document id.
                if (!parameters.Any(p => p.Name == "pBelId")) throw new ArgumentNullException("pBelId");
                if (!parameters.Any(p => p.Name == "pArbeitsplatz")) throw new ArgumentNullException("pArbeitsplatz");

                // A false result is not an exception: the macro cancels but still returns through
                // the normal path below.
                if (!EtikettierungManager.StartValidate(Mandant, ConversionHelper.ToString(parameters.TryGetItem("pArbeitsplatz").Value), ConversionHelper.ToInt32(parameters.TryGetItem("pBelId").Value)))
                {
                    //Es dürfen nur Aufträge auf einen Arbeitsplatz für die Etikettierung freigegeben werden
                    cancel = true;
                    // The message reads the workplace again from pArbeitsplatz, the same value
                    // that was passed to the check.
                    cancelMessage = $"Auf dem Arbeitsplatz '{ConversionHelper.ToString(parameters.TryGetItem("pArbeitsplatz").Value)}' sind weitere Fertigaufträge für die " +
                        "Etikettierung freigegeben.";
                }

                return parameters;
            }
            catch (Exception ex)
            {
                // An exception from the check or a missing parameter cancels the step just as a
                // failed validation does.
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
