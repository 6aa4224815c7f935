/*
 * Checks whether the selected documents and positions can be released: it reads the macro's named
 * parameters into a key and a build configuration, then has a builder from the factory run its
 * validation for that key. The required parameters are checked first, and optional ones fall back
 * to fixed defaults. Builder errors and any thrown exception both end up in the cancel flag and
 * message, and the parameters object is returned as received.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegfreigabeExecuteValidate : MacroProcessBase
    {
        protected override string Name => nameof(MdeBelegfreigabeExecuteValidate);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // The outputs are reset first so that a run with no errors reports no cancel,
                // whatever values the caller passed in.
                cancel = false;
                cancelMessage = string.Empty;

                // Parameter
                if (!parameters.Any(p => p.Name == "pBelIdSelected")) throw new ArgumentNullException("pBelIdSelected");
                // Each missing required parameter throws, and the catch below turns that into a
                // cancel whose message is the exception text.
                if (!parameters.Any(p => p.Name == "pBelPosIdSelected")) throw new ArgumentNullException("pBelPosIdSelected");
                if (!parameters.Any(p => p.Name == "pMdeBelegartSollbeleg")) throw new ArgumentNullException("pMdeBelegartSollbeleg");
                if (!parameters.Any(p => p.Name == "pMdeUser")) throw new ArgumentNullException("pMdeUser");
                if (!parameters.Any(p => p.Name == "pMdeBelegartModus")) throw new ArgumentNullException("pMdeBelegartModus");

                // The ID lists stay raw parameter strings; only Erfassungsart is converted to
                // Int16, and it also selects both forms of ReferenzTyp below.
                var vDataKey = new MdeFreigabeKey
                {
                    BelIdList = parameters.TryGetItem("pBelIdSelected").Value,
                    BelPosIdList = parameters.TryGetItem("pBelPosIdSelected").Value,
                    MdeBelegkennzeichenDestination = parameters.TryGetItem("pMdeBelegartSollbeleg").Value,
                    MdeUserDestination = parameters.TryGetItem("pMdeUser").Value,
                    Erfassungsart = ConversionHelper.ToInt16(parameters.TryGetItem("pMdeBelegartModus").Value)
                };

                // The defaults differ by flag: CreateSemaphore and Sammelfreigabe are true when
                // their parameter is absent, and the print flags are false. The check parameters
                // are inverted, so pCheckKreditlimit "false" gives NoCheckKreditlimit true, while
                // an absent parameter gives false. Absent modes become 0, LieferterminMax becomes
                // DateTime.MinValue and the printer becomes an empty string.
                var config = new MdeBuildFreigabeConfig
                {
                    CreateSemaphore = !parameters.Any(p => p.Name == "pCreateSemaphore") || ConversionHelper.ToBoolean(parameters.TryGetItem("pCreateSemaphore").Value),
                    Sammelfreigabe = !parameters.Any(p => p.Name == "pSammelfreigabe") || ConversionHelper.ToBoolean(parameters.TryGetItem("pSammelfreigabe").Value),
                    ReferenzTyp = FreigabeHelper.GetReferenzTyp(vDataKey.Erfassungsart),
                    ReferenzTypShortValue = FreigabeHelper.GetReferenzTyp(vDataKey.Erfassungsart, true),
                    PositionFreigabeMode = parameters.Any(p => p.Name == "pPosMode") ? (BelegPositionFreigabeModus)ConversionHelper.ToInt16(parameters.TryGetItem("pPosMode").Value) : 0,
                    AutoFreigabeMode = BelegfreigabeAutomatischModus.Zwischenspeicher,
                    PrintAbfBeleg = parameters.Any(p => p.Name == "pPrintAbfbeleg") && ConversionHelper.ToBoolean(parameters.TryGetItem("pPrintAbfbeleg").Value),
                    PrintFreigabeBeleg = parameters.Any(p => p.Name == "pPrintFreigabebeleg") && ConversionHelper.ToBoolean(parameters.TryGetItem("pPrintFreigabebeleg").Value),
                    PrinterFreigabeBeleg = parameters.Any(p => p.Name == "pPrinterFreigabebeleg") ? parameters.TryGetItem("pPrinterFreigabebeleg").Value : "",
                    NoCheckKreditlimit = parameters.Any(p => p.Name == "pCheckKreditlimit") && !ConversionHelper.ToBoolean(parameters.TryGetItem("pCheckKreditlimit").Value),
                    NoCheckLiefersperre = parameters.Any(p => p.Name == "pCheckLiefersperre") && !ConversionHelper.ToBoolean(parameters.TryGetItem("pCheckLiefersperre").Value),
                    CheckLieferterminMode = parameters.Any(p => p.Name == "pLieferterminFreigabeModus") ? (BelegPositionLieferterminCheckMode)ConversionHelper.ToInt16(parameters.TryGetItem("pLieferterminFreigabeModus").Value) : 0,
                    LieferterminMax = parameters.Any(p => p.Name == "pLiefertermin") ? ConversionHelper.ToDateTime(parameters.TryGetItem("pLiefertermin").Value) : DateTime.MinValue
                };

                // Mandant comes from the base class, and the builder validates against it using
                // the configuration assembled above.
                var builder = MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, config);
                builder.BelegFreigabeValidate(vDataKey);

                // Fehlermeldungen abarbeiten
                cancel = builder.Errors.Count > 0;
                // Any collected error cancels the macro, and all error descriptions are joined
                // into one summary message.
                if (cancel)
                {
                    cancelMessage = builder.Errors.GetDescriptionSummary();
                }
            }
            catch (Exception ex)
            {
                // Conversion failures from ConversionHelper also land here, as well as the
                // missing-parameter exceptions.
                cancel = true;
                cancelMessage = ex.Message;
            }

            return parameters;
        }

        /// <summary>
        /// No preparation is done before Execute runs.
        /// </summary>
        protected override void Prepare()
        {
            //nix
        }
    }
}
