/*
 * Runs a document release (Freigabe) from macro parameters. It first checks that five required
 * parameters are present, then builds a release key from the selected ids, the destination code,
 * the user and the capture mode. Optional parameters, with defaults where they are absent, fill a
 * release configuration. A factory creates a builder for the current Mandant and that
 * configuration, and the builder processes the key. Builder errors cancel the macro with a summary
 * message; on success, the builder's print keys are written back into the parameters. Any
 * exception also cancels, using the exception message.
 */
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegfreigabeExecute : MacroProcessBase
    {
        protected override string Name => "MdeBelegfreigabeExecute";

        protected override NamedParameters Execute(NamedParameters parameters, ref Boolean cancel, ref String cancelMessage)
        {
            try
            {
                // Reset both ref outputs first, so a successful run reports no cancellation
                // whatever the caller passed in.
                cancel = false;
                cancelMessage = string.Empty;

                // A missing required parameter throws, and the catch turns that into cancel = true
                // with the exception message, so the builder never runs.
                if (!parameters.Any(p => p.Name == "pBelIdSelected")) { throw new ArgumentNullException("pBelIdSelected"); }
                if (!parameters.Any(p => p.Name == "pBelPosIdSelected")) { throw new ArgumentNullException("pBelPosIdSelected"); }
                if (!parameters.Any(p => p.Name == "pMdeBelegartSollbeleg")) { throw new ArgumentNullException("pMdeBelegartSollbeleg"); }
                if (!parameters.Any(p => p.Name == "pMdeUser")) { throw new ArgumentNullException("pMdeUser"); }
                if (!parameters.Any(p => p.Name == "pMdeBelegartModus")) { throw new ArgumentNullException("pMdeBelegartModus"); }

                // The id lists are passed through as raw strings and are not parsed here.
                // Erfassungsart is converted to Int16 and also selects the reference type below.
                var belegKey = new belnetor.Mde.MdeFreigabeKey
                {
                    BelIdList = parameters.TryGetItem("pBelIdSelected").Value,
                    BelPosIdList = parameters.TryGetItem("pBelPosIdSelected").Value,
                    MdeBelegkennzeichenDestination = parameters.TryGetItem("pMdeBelegartSollbeleg").Value,
                    MdeUserDestination = parameters.TryGetItem("pMdeUser").Value,
                    Erfassungsart = parameters.TryGetItem("pMdeBelegartModus").Value.ToInt16()
                };

                // Defaults for absent parameters: CreateSemaphore and Sammelfreigabe are true; the
                // print flags are false; the printer is ""; pPosMode gives KompletteBelege;
                // pLieferterminFreigabeModus gives No; and pLiefertermin gives DateTime.MinValue.
                // The check flags are inverted. pCheckKreditlimit = false gives NoCheckKreditlimit
                // = true, while true or absent leaves the check on.
                var freigabeConfig = new MdeBuildFreigabeConfig
                {
                    CreateSemaphore = !parameters.Any(p => p.Name == "pCreateSemaphore") || parameters.TryGetItem("pCreateSemaphore").Value.ToBoolean(),
                    Sammelfreigabe = !parameters.Any(p => p.Name == "pSammelfreigabe") || parameters.TryGetItem("pSammelfreigabe").Value.ToBoolean(),
                    ReferenzTyp = FreigabeHelper.GetReferenzTyp(belegKey.Erfassungsart),
                    ReferenzTypShortValue = FreigabeHelper.GetReferenzTyp(belegKey.Erfassungsart, true),
                    AutoFreigabeMode = BelegfreigabeAutomatischModus.KeineAutomatik,
                    PositionFreigabeMode = (!parameters.Any(p => p.Name == "pPosMode") ? BelegPositionFreigabeModus.KompletteBelege : parameters.TryGetItem("pPosMode").Value.ToInt16().ToEnum<BelegPositionFreigabeModus>()),
                    PrintAbfBeleg = parameters.Any(p => p.Name == "pPrintAbfbeleg") && parameters.TryGetItem("pPrintAbfbeleg").Value.ToBoolean(),
                    PrintFreigabeBeleg = parameters.Any(p => p.Name == "pPrintFreigabebeleg") && parameters.TryGetItem("pPrintFreigabebeleg").Value.ToBoolean(),
                    PrinterFreigabeBeleg = parameters.Any(p => p.Name == "pPrinterFreigabebeleg") ? parameters.TryGetItem("pPrinterFreigabebeleg").Value : "",
                    NoCheckKreditlimit = parameters.Any(p => p.Name == "pCheckKreditlimit") && !parameters.TryGetItem("pCheckKreditlimit").Value.ToBoolean(),
                    NoCheckLiefersperre = parameters.Any(p => p.Name == "pCheckLiefersperre") && !parameters.TryGetItem("pCheckLiefersperre").Value.ToBoolean(),
                    CheckLieferterminMode = (!parameters.Any(p => p.Name == "pLieferterminFreigabeModus") ? BelegPositionLieferterminCheckMode.No : parameters.TryGetItem("pLieferterminFreigabeModus").Value.ToInt16().ToEnum<BelegPositionLieferterminCheckMode>()),
                    LieferterminMax = (parameters.Any(p => p.Name == "pLiefertermin") ? parameters.TryGetItem("pLiefertermin").Value.ToDateTime() : DateTime.MinValue),
                    MdeBelegkennzeichenChangeAllowed = false
                };

                // A new builder is created on every call, so no release state carries over between
                // runs.
                var builder = Freigabe.Builders.MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, freigabeConfig);

                builder.BelegFreigabe(belegKey);

                // Cancellation depends only on the builder's error count after BelegFreigabe. With
                // one error, cancel is true and the summary becomes the message. With zero errors,
                // the print parameters are prepared.
                cancel = builder.Errors.Count > 0;

                if (!cancel) { PrintParameterPrepare(parameters, builder); }
                else { cancelMessage = builder.Errors.GetDescriptionSummary(); }

                // Every path returns the same parameters collection. Print parameters are added
                // only when the release succeeded.
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }

        /// <summary>
        /// Writes each print-key group as a comma-joined list into _MdeBelegeToPrint or
        /// _AbfBelegeToPrint. A group is written only when its print flag is set in the builder's
        /// config and the builder returned that group; otherwise the parameter is left untouched.
        /// </summary>
        private void PrintParameterPrepare(NamedParameters parameters, Freigabe.Builders.IMdeBuildFreigabe builder)
        {
            var printKeys = builder.GetPrintKeys();

            if (builder.MdeBuildFreigabeConfig.PrintFreigabeBeleg && printKeys.ContainsKey("FreigabeBelege"))
            {
                parameters.SetParameter("_MdeBelegeToPrint", string.Join(",", printKeys["FreigabeBelege"]));
            }

            if (builder.MdeBuildFreigabeConfig.PrintAbfBeleg && printKeys.ContainsKey("AbfBelege"))
            {
                parameters.SetParameter("_AbfBelegeToPrint", string.Join(",", printKeys["AbfBelege"]));
            }
        }
    }
}
