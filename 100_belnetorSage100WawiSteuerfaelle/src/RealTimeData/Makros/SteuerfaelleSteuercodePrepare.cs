/*
 * Macro step that works out the country of the Rechnungsempfänger and writes it back into the
 * _rELand parameter. Execute requires all six parameters to be present and reads five of them as
 * inputs. It hands them with the Mandant to SteuercodeHelper.ErmittleLandRechnungsempfaenger and
 * stores the result. Any exception, including a missing parameter, sets cancel and copies its
 * message into cancelMessage. The parameter collection is returned in every case, and Prepare does
 * nothing.
 */
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Steuerfaelle.RealTimeData.Makros
{
    public class SteuerfaelleSteuercodePrepare : MacroProcessBase
    {
        #region Macro Parameter
        // _erfassungsart: Erfassungsart
        // _a0Land: A0 Landfeld
        // _a0Konto: A0 Kontofeld
        // _a2Land: A2(5) Landfeld
        // _vKRechnungsempfaenger: Landfeld Rechnungsempfänger für Verkauf (String)
        // _rELand: Landfeld Rechnungsempfänger
        #endregion

        protected override string Name => "SteuerfaelleSteuercodePrepare";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Resets both outputs first, so a successful run reports no cancel whatever the
                // caller passed in.
                cancel = false;
                cancelMessage = string.Empty;

                // Parameter prüfen
                if (!parameters.Any(p => p.Name == "_erfassungsart")) throw new ArgumentNullException("_erfassungsart");

                // Only presence is checked; a parameter that exists with an empty value passes and
                // is converted below.
                if (!parameters.Any(p => p.Name == "_a0Land")) throw new ArgumentNullException("_a0Land");
                if (!parameters.Any(p => p.Name == "_a0Konto")) throw new ArgumentNullException("_a0Konto");

                if (!parameters.Any(p => p.Name == "_a2Land")) throw new ArgumentNullException("_a2Land");
                
                if (!parameters.Any(p => p.Name == "_vKRechnungsempfaenger")) throw new ArgumentNullException("_vKRechnungsempfaenger");
                
                // _rELand is only written, never read, yet it must already exist, or the step
                // cancels.
                if (!parameters.Any(p => p.Name == "_rELand")) throw new ArgumentNullException("_rELand");

                // Felder initialisieren
                Erfassungsart aErfassungsart = (Erfassungsart)ConversionHelper.ToInt32(parameters.TryGetItem("_erfassungsart").Value);
                // The presence checks above ensure TryGetItem finds each of these names before its
                // Value is read.
                string aA0Land = ConversionHelper.ToString(parameters.TryGetItem("_a0Land").Value);
                string aA0Konto = ConversionHelper.ToString(parameters.TryGetItem("_a0Konto").Value);
                string aA2Land = ConversionHelper.ToString(parameters.TryGetItem("_a2Land").Value);
                string aVKRechnungsempfaenger = ConversionHelper.ToString(parameters.TryGetItem("_vKRechnungsempfaenger").Value);

                SteuercodeHelper helper = new SteuercodeHelper();
                // The static helper produces the result from the Mandant and the five inputs; its
                // return value is the only output of this step.
                string aRELand = SteuercodeHelper.ErmittleLandRechnungsempfaenger(Mandant, aErfassungsart, aA0Land, aA0Konto, aA2Land, aVKRechnungsempfaenger);

                // Overwrites the existing _rELand entry; this is how the result reaches the
                // caller.
                parameters.SetParameter("_rELand", aRELand);

                return parameters;
            }
            catch (Exception exc)
            {
                // For a missing parameter this is an ArgumentNullException, whose message contains
                // the parameter name.
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
            // nothing to prepare
        }
    }
}
