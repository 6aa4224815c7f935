/*
 * Records a manually scanned shipping unit against a production order. It first checks that order
 * number, unit code, document year and labelling area are all present. It then builds an
 * EtikettierungManager for the order and the optional position and passes the unit code, as a long
 * number, with the year to ScanVersandeinheit. No output parameter is set, so success or failure
 * shows only in cancel and cancelMessage.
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
    public class EtikettierungScanManuellVe : MacroProcessBase
    {
        protected override string Name { get { return "EtikettierungScanManuellVe"; } }

        /*
        Verwendete Techn. Felder:
        Name:                       < Datentyp >            Mussfeld    Wert/Beschreibung
        Etikettierung-EtikettierungScanManuellVe
        ProdAuftragNr               < Int[24] >             Ja          gültige Fert.Auf.'die die Position beinhaltet
        Versandeinheit              < Text[15] >            Ja          Scancode einer Versandeinheit
        Belegjahr                   < Int16[5] >            Ja          Belegjahr, kommt aus den Scan
        _EtikettierungBereich       < Text[25] >            Ja          Etikettierungbereich         
                                                                        pos.1 = enum EtikettierungBereich
        pBelPosId                   < Text[25] >            Nein        Dient als Filter auf 1 Position    
        */

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Each missing field throws with its own message, and the catch below turns that
                // message into cancelMessage.
                if (!parameters.Any(p => p.Name == "ProdAuftragNr")) throw new ArgumentNullException("Versandeinheit nicht übergeben (Fertigungsauftrag).");
                if (!parameters.Any(p => p.Name == "Versandeinheit")) throw new ArgumentNullException("Versandeinheit nicht übergeben (Versandeinheit).");
                if (!parameters.Any(p => p.Name == "Belegjahr")) throw new ArgumentNullException("Versandeinheit nicht übergeben (Belegjahr).");
                if (!parameters.Any(p => p.Name == "_EtikettierungBereich")) throw new ArgumentNullException("Versandeinheit nicht übergeben (EtikettierungBereich).");

                EtikettierungBereich etikettierungBereich = (EtikettierungBereich)ConversionHelper.ToInt32(parameters.TryGetItem("_EtikettierungBereich").Value);

                // Optional position filter, which is 0 when pBelPosId is absent.
                int belPosId = parameters.Any(p => p.Name == "pBelPosId") ? ConversionHelper.ToInt32(parameters.TryGetItem("pBelPosId").Value) : 0;

                // ProdAuftragNr takes the place that pBelId has in the other macros as the
                // manager's document id.
                var etikettierungManager = new EtikettierungManager(Mandant, ConversionHelper.ToInt32(parameters.TryGetItem("ProdAuftragNr").Value), belPosId, etikettierungBereich);

                // long.Parse accepts only integer text. A code containing letters or separators
                // throws FormatException, and one beyond the long range throws OverflowException.
                // Both end as cancel messages. The year is converted with ToInt16.
                etikettierungManager.ScanVersandeinheit(
                    long.Parse(ConversionHelper.ToString(parameters.TryGetItem("Versandeinheit").Value)),
                    ConversionHelper.ToInt16(parameters.TryGetItem("Belegjahr").Value));

                return parameters;
            }
            catch (Exception ex)
            {
                // The scan is not retried, and parameters are returned without changes from this
                // macro.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// No preparation is needed before Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
