/*
 * Macro step that cancels when no Steuerfälle match the Abgangsort, the Rechnungsempfänger country
 * and the Lieferland. Execute requires _abgangsort, _lieferland and _rELand and reads them as
 * strings. Only when Abgangsort is non-empty does it query SteuerfaelleData.Get for the Mandant. A
 * null or empty result sets cancel and leaves cancelMessage empty. An empty Abgangsort never
 * cancels, and an exception cancels with its message.
 */
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    public class SteuerfaelleSteuercodeValidate : MacroProcessBase
    {
        #region Makro Parameter
        // _abgangsort: Abgangsort (Adresse)
        // _lieferland: Lieferland
        // _rELand: Land Rechnungsempfänger
        #endregion

        protected override string Name => "SteuerfaelleSteuercodeValidate";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Resets both outputs, so only a failed lookup or an exception below can cancel.
                cancel = false;
                cancelMessage = string.Empty;

                // Abgangsort Prüfung
                if (!parameters.Any(p => p.Name == "_abgangsort")) throw new ArgumentNullException("_abgangsort");
                // A missing parameter throws and is turned into cancel with the exception message
                // by the catch below.
                if (!parameters.Any(p => p.Name == "_lieferland")) throw new ArgumentNullException("_lieferland");
                if (!parameters.Any(p => p.Name == "_rELand")) throw new ArgumentNullException("_rELand");

                // Felder initialisieren
                string aAbgangsort = ConversionHelper.ToString(parameters.TryGetItem("_abgangsort").Value);
                // These values are passed straight to the lookup; no parameter is changed.
                string aLieferland = ConversionHelper.ToString(parameters.TryGetItem("_lieferland").Value);
                string aRELand = ConversionHelper.ToString(parameters.TryGetItem("_rELand").Value);

                // verkürzt: Abgangsort muss gefüllt sein (Validate sollte nur anschlagen, wenn Abgangsort gefüllt ist)
                if (aAbgangsort != "") {
                    // Steuerfälle ermitteln
                    var lSteuerfaelle = SteuerfaelleData.Get(Mandant, aAbgangsort, aRELand, aLieferland);

                    // Abbruch wenn keine Steuerfälle gefunden wurden
                    if (lSteuerfaelle == null || !lSteuerfaelle.Any())
                        cancel = true;
                }

                // The parameters come back unchanged. For example, a non-empty Abgangsort with no
                // matching Steuerfälle returns cancel true and an empty cancelMessage.
                return parameters;
            }
            catch (Exception e)
            {
                // Unlike a lookup with no result, an exception also fills cancelMessage.
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
            // nothing to prepare
        }
    }
}
