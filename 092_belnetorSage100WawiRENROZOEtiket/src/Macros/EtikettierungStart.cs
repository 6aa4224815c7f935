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
    /// <summary>
    /// Starts labelling of a production order at a workstation with its printer and the requested
    /// quantity.
    /// </summary>
    public class EtikettierungStart : MacroProcessBase
    {
        protected override string Name { get { return "EtikettierungStart"; } }

        /*
        Verwendete Techn. Felder:
        Name:                       < Datentyp >            Mussfeld    Wert/Beschreibung
        Etikettierung-EtikettierungStart:
        pBelId                      < Int[24]  >            Ja          gültige Fert.Auf.'die die Position beinhaltet
        _EtikettierungBereich       < Text[25] >            Ja          Etikettierungbereich         
                                                                        pos.1 = enum EtikettierungBereich
        pBelPosId                   < Text[25] >            Nein        Dient als Filter auf 1 Position        
        pArbeitsplatz               < Text[25] >            Ja          Aktueller Arbeitsplatz
        pDrucker                    < Text[25] >            Ja          Drucker, der für den Arbeitsplatz definiert ist
        pMenge                      < Dezimal >             Ja          Gewünschte Menge -- Wird benötigt damit der Freigabedialog Offen bleibt, wenn ggf. mehr Etiketierungitem il9iste sind, als die gewünschte Menge.
        */

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Only pBelId and _EtikettierungBereich are checked; pArbeitsplatz, pDrucker and
                // pMenge are read even when missing.
                if (!parameters.Any(p => p.Name == "pBelId")) throw new ArgumentNullException("pBelId");

                // 0 means no position filter.
                int belPosId = parameters.Any(p => p.Name == "pBelPosId") ? ConversionHelper.ToInt32(parameters.TryGetItem("pBelPosId").Value) : 0;

                if (!parameters.Any(p => p.Name == "_EtikettierungBereich")) throw new ArgumentNullException("Versandeinheit nicht übergeben (EtikettierungBereich).");
                // The number is cast to the enum without a range check.
                EtikettierungBereich etikettierungBereich = (EtikettierungBereich)ConversionHelper.ToInt32(parameters.TryGetItem("_EtikettierungBereich").Value);

                var etikettierungManager = new EtikettierungManager(Mandant, ConversionHelper.ToInt32(parameters.TryGetItem("pBelId").Value), belPosId, etikettierungBereich);

                etikettierungManager.Start(
                    ConversionHelper.ToString(parameters.TryGetItem("pArbeitsplatz").Value),
                    ConversionHelper.ToString(parameters.TryGetItem("pDrucker").Value),
                    ConversionHelper.ToDecimal(parameters.TryGetItem("pMenge").Value)
                );

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()        {            
        }
    }
}
