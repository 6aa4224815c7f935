/*
 * Creates shipping units for the document given in pBelId and reports their keys back. Execute
 * checks the required parameters and builds an EtikettierungManager from the document id, the
 * optional position filter and the labelling area. The manager clones its items up to the
 * requested unit count, every item is stamped with workplace and quantity, and then
 * CreateVersandeinheit runs. The distinct unit keys are written to _Versandeinheiten as a
 * semicolon list, the separator that AppLibPrintFunctions splits on. Any exception sets cancel and
 * passes its message back instead of propagating.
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
    public class EtikettierungCreateVe : MacroProcessBase
    {
        protected override string Name { get { return "EtikettierungCreateVe"; } }

        /*
        Verwendete Techn. Felder:
        Name:                   < Datentyp >            Mussfeld    Wert/Beschreibung
        Etikettierung-EtikettierungCreateVe:
        pBelId                  < Int[24] >             Ja          gültiger Fert.Auf.'die die Position beinhaltet
        _AnzahlVersandeinheiten < Integer[2] >          Nein        Anzahl der anzulegenden VE, ohne Angabe wird 1 VE angelegt
        _EtikettierungBereich   < Text[25] >            Ja          Etikettierungbereich         
                                                                        pos.1 = enum EtikettierungBereich
        pBelPosId               < Text[25] >            Nein        Dient als Filter auf 1 Position        
        pArbeitsplatz           < Text[25] >            Ja          Aktueller Arbeitsplatz
        pMenge                  < Decimal>              Ja          Menge die auf die VE verbucht wird

        OUT:
        _Versandeinheiten       <Text[200]}             Nein        Liste der VE(nts) die im MP angelegt worden sind.
        */

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Reset on entry so that a cancel state set by the caller does not survive a
                // successful run.
                cancel = false;
                cancelMessage = string.Empty;

                // These are presence checks only. _AnzahlVersandeinheiten and pBelPosId are
                // optional and handled below.
                if (!parameters.Any(p => p.Name == "pBelId")) throw new ArgumentNullException("pBelId");
                if (!parameters.Any(p => p.Name == "pArbeitsplatz")) throw new ArgumentNullException("pArbeitsplatz");
                if (!parameters.Any(p => p.Name == "pMenge")) throw new ArgumentNullException("pMenge");
                if (!parameters.Any(p => p.Name == "_EtikettierungBereich")) throw new ArgumentNullException("Versandeinheit nicht übergeben (EtikettierungBereich).");

                // The area arrives as an integer and is cast to the EtikettierungBereich enum.
                EtikettierungBereich etikettierungBereich = (EtikettierungBereich)ConversionHelper.ToInt32(parameters.TryGetItem("_EtikettierungBereich").Value);

                short _AnzahlVersandeinheiten = ConversionHelper.ToInt16(parameters.TryGetItem("_AnzahlVersandeinheiten").Value);
                // A count of zero is raised to one, so at least one unit is requested. For
                // example, 0 becomes 1 and 3 stays 3.
                if (_AnzahlVersandeinheiten == 0) _AnzahlVersandeinheiten = 1;

                // When pBelPosId is absent, 0 is passed to the manager as the position id.
                int belPosId = parameters.Any(p => p.Name == "pBelPosId") ? ConversionHelper.ToInt32(parameters.TryGetItem("pBelPosId").Value) : 0;

                var etikettierungManager = new EtikettierungManager(Mandant, ConversionHelper.ToInt32(parameters.TryGetItem("pBelId").Value), belPosId, etikettierungBereich);

                // Cloning runs first so that the loop below stamps every item in
                // EtikettierungItems after cloning, clones included.
                etikettierungManager.CloneEtikettierungItems(_AnzahlVersandeinheiten);

                foreach(var p in etikettierungManager.EtikettierungItems) {
                    p.Arbeitsplatz = ConversionHelper.ToString(parameters.TryGetItem("pArbeitsplatz").Value);
                    // Each item gets the full pMenge; the quantity is not divided across the
                    // units.
                    p.MengeVE = ConversionHelper.ToDecimal(parameters.TryGetItem("pMenge").Value);
                }

                etikettierungManager.CreateVersandeinheit();

                // Distinct collapses items that share a key, so the list can be shorter than the
                // number of items. This output is written only on the success path.
                parameters.SetParameter("_Versandeinheiten", string.Join(";", etikettierungManager.EtikettierungItems.Select(p => p.VersandeinheitKey).Distinct()));

                return parameters;
            }
            catch (Exception exp)
            {
                // On failure the parameters go back without _Versandeinheiten being set by this
                // run.
                cancel = true;
                cancelMessage = exp.Message;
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
