/*
 * Reads the _FaBelID value and the _MitUnterbaugruppen flag from the parameters, runs
 * ValidateVersandeinheiten on a separate validator, and reports its error summary. With check mode
 * 1 the summary becomes a warning parameter; otherwise a non-empty summary cancels the call.
 */
using System;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Pps.RealTimeData.Macros {
    class GesamtfertigmeldungValidator : MacroProcessBase {
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage) {
            try {
                cancel = false;
                cancelMessage = string.Empty;
                int fabelId = ConversionHelper.ToInt32(parameters.TryGetItem("_FaBelID").Value);
                bool includeUnterbaugruppen = ConversionHelper.ToBoolean(parameters.TryGetItem("_MitUnterbaugruppen").Value);
                belnetor.Sage100.Wawi.Pps.RENROZO.GesamtfertigmeldungValidator validator = new belnetor.Sage100.Wawi.Pps.RENROZO.GesamtfertigmeldungValidator(Mandant, fabelId);
                validator.ValidateVersandeinheiten(includeUnterbaugruppen);
                // In mode 1 cancelMessage stays empty, so this path never cancels.
                if (validator.CheckMode == 1) parameters.SetParameter("_VersandeinheitenWarning", validator.Errors.GetDescriptionSummary());
                else cancelMessage = validator.Errors.GetDescriptionSummary();
                // An empty summary leaves cancel false and lets the call continue.
                cancel = !string.IsNullOrEmpty(cancelMessage);
                if (cancel) return parameters;
            } catch (Exception ex) {
                // Any exception, including one from conversion or validation, cancels with its
                // message while the parameters are still returned.
                cancel = true;
                cancelMessage = ex.Message;
            }
            return parameters;
        }
        protected override string Name { get { return "GesamtfertigmeldungValidator"; } }
        protected override void Prepare() {
        }
    }
}
