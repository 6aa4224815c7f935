/*
 * Creates empty shipping units that are not tied to a document, so the manager is built from the
 * Mandant alone. A default item is initialised, and the first item gets the storage place,
 * resolved from its short name, and the load carrier. That item is then cloned to the requested
 * count and the units are created. The distinct keys are returned in _Versandeinheiten as a
 * semicolon list, and errors set cancel with the message.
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
    public class EtikettierungCreateVeLeer : MacroProcessBase
    {
        protected override string Name { get { return "EtikettierungCreateVeLeer"; } }

        /*
        Verwendete Techn. Felder:
        Name:                   < Datentyp >            Mussfeld    Wert/Beschreibung
        EtikettierungCreateVeLeer:
        _AnzahlVersandeinheiten < Integer[2] >          Nein        Wird Eine angegeben, wird ein Entspr. Anzahl Leere VE-Objekte erstellt
        pLadungstraeger         < Text[15] >            Ja          Ladungsträger, von dem die VE abgelegt wird.
        pLagerplatz             < Text[15] >            Ja          Lagerplatz, von dem die VE abgelegt wird

        OUT:
        _Versandeinheiten       <Text[200]}             Nein        Liste der VE(nts) die im MP angelegt worden sind.
        */

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // The count is not raised from zero here, unlike in EtikettierungCreateVe, so zero
                // reaches CloneEtikettierungItems unchanged.
                short _AnzahlVersandeinheiten = ConversionHelper.ToInt16(parameters.TryGetItem("_AnzahlVersandeinheiten").Value);

                var etikettierungManager = new EtikettierungManager(Mandant);

                // This call must run before the next two lines, which index EtikettierungItems[0]
                // and fill in only that first item.
                etikettierungManager.InitEtikettierungItemDefault();
                // pLagerplatz holds a short name, which KurzbezeichnungToLagerplatz converts into
                // the value stored in PlatzID.
                etikettierungManager.EtikettierungItems[0].PlatzID = Sage100.Integration.Lager.LagerData.KurzbezeichnungToLagerplatz(Mandant, ConversionHelper.ToString(parameters.TryGetItem("pLagerplatz").Value));
                etikettierungManager.EtikettierungItems[0].Ladungstraeger = ConversionHelper.ToString(parameters.TryGetItem("pLadungstraeger").Value);

                // Runs after the first item carries place and load carrier, so cloning starts from
                // the filled-in item.
                etikettierungManager.CloneEtikettierungItems(_AnzahlVersandeinheiten);

                etikettierungManager.CreateVersandeinheit();

                // Uses the same output format as EtikettierungCreateVe, so the print function's
                // split on ';' can read it.
                parameters.SetParameter("_Versandeinheiten", string.Join(";", etikettierungManager.EtikettierungItems.Select(p => p.VersandeinheitKey).Distinct()));

                return parameters;
            }
            catch (Exception exp)
            {
                // A failure anywhere above, including the storage-place lookup, ends here as a
                // cancel with the exception text.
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
