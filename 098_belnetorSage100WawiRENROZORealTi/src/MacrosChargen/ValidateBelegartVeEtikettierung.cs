/*
 * Decides whether shipping-unit labelling should open and records that decision in the
 * "_ValidateOpen" parameter. Execute first requires six named parameters, then works through the
 * cases in order. If positions already hold shipping units, it returns at once and leaves
 * "_ValidateOpen" as the caller passed it. A manual call sets true. Otherwise the labelling flag
 * of the document type from BelegartHelper is combined with the article check from PalettenHelper.
 * Exceptions become a cancel.
 */
using System;
using System.Linq;
using Renlarex.Business.Shared.AuthorizationService;
using Renlarex.Core.DataAccess;
using Renlarex.Core.DataAccess.Criteria;
using Renlarex.Core.Framework.Settings;
using Renlarex.OfficeLine.DataAccess;
using Renlarex.OfficeLine.DataAccess.Devices;
using Renlarex.OfficeLine.DataAccess.Pps;
using Renlarex.OfficeLine.MacroLib;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.DataAccess.Scripts;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Helpers;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
    /// <summary>
    /// Makro zum prüfen, ob ein <see cref="BelegArt"/> Versandeinheiten Etikettierung erfordert
    /// (Wird die Belegart beim Verpackungsauftrag verwendet?)
    /// <para>
    /// Fall Entscheidung:
    /// <list type="bullet">
    /// <item><description>
    /// <c>_BelnetorPalettePosReferencenLeer: false</c> → Rückgabe ohne weitere Prüfung (VEs bereits in Position).
    /// </description></item>
    /// <item><description>
    /// <c>_IstManuell: true</c> → Manuelles Öffnen erlauben.
    /// </description></item>
    /// <item><description>
    /// Sonst → BelegArt und Artikel prüfen.
    /// Bei Treffer: Öffnen. Bei Miss: Nicht öffnen.
    /// </description></item>
    /// </list>
    /// </para>
    /// </summary>
    public class ValidateBelegartVeEtikettierung : MacroProcessBase
    {
        protected override string Name
        {
            get { return "ValidateBelegartVeEtikettierung"; }
        }

        /// <summary>
        /// There are three return points; each returns the same parameter collection that was
        /// passed in.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Reset so that a successful run never carries over a cancel state from the
                // caller.
                cancel = false;
                cancelMessage = string.Empty;
                
                #region ###### Validate Parameters ######
                // _Artikelnummer and _BelnetorPalettePosReferencenLeer are required here as well; a
                // missing one throws and is reported as a cancel.
                if (!parameters.Any(p => p.Name == "_Kennzeichen")) throw new ArgumentNullException("Kennzeichen");
                if (!parameters.Any(p => p.Name == "_Erfassungsart")) throw new ArgumentNullException("Erfassungsart");
                if (!parameters.Any(p => p.Name == "_Artikelnummer")) throw new ArgumentNullException("Artikelnummer");
                if (!parameters.Any(p => p.Name == "_IstManuell")) throw new ArgumentNullException("IstManuell");
                if (!parameters.Any(p => p.Name == "_ValidateOpen")) throw new ArgumentNullException("ValidateOpen");
                if (!parameters.Any(p => p.Name == "_BelnetorPalettePosReferencenLeer")) throw new ArgumentNullException("BelnetorPalettePosReferencenLeer");
                #endregion

                #region ###### Fall 1 (Ausnahme): Versandeinheiten bereits in Position → Rückgabe ######
                // The flag is negated: a value that converts to false means shipping units are
                // already referenced in the position. This case is checked before the manual one,
                // so even a manual call then leaves "_ValidateOpen" untouched.
                if (!ConversionHelper.ToBoolean(parameters.TryGetItem("_BelnetorPalettePosReferencenLeer").Value))
                {
                    TraceLog.LogVerbose("Versandeinheiten bereits in Position vorhanden");
                    return parameters;
                }
                #endregion

                #region ###### Fall Manuell: IstManuell=true → Öffnen erlauben ######
                // A manual call allows opening without looking at the document type or the
                // article, and it returns straight away.
                if (ConversionHelper.ToBoolean(parameters.TryGetItem("_IstManuell").Value))
                {
                    parameters.SetParameter("_ValidateOpen", true);
                    return parameters;
                }
                #endregion

                #region ###### Fall Scanner/Leer: BelegArt prüfen, nicht öffnen wenn nicht konfiguriert ######
                // Kennzeichen and Erfassungsart are only read in this last case, after both early
                // exits.
                var paraKennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
                // The number is cast to the enum without checking that it is a defined member.
                var paraErfassungsart = (Erfassungsart)ConversionHelper.ToInt16(parameters.TryGetItem("_Erfassungsart").Value);

                // This uses the labelling setting of the document type, not its entry setting.
                var validate = BelegartHelper.VersandeinheitenEtikettierung(Mandant, paraKennzeichen, paraErfassungsart);
                // The article is only checked on a hit. For example, document type true and
                // article false gives false.
                if (validate)
                {
                    // Finale Validierung: Prüfen ob Artikel überhaupt VE-Logik hat
                    validate = PalettenHelper.IstVersandeinheitenArtikel(Mandant, ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value));
                }
                // Both true and false are written, so the caller's incoming value is replaced in
                // this case.
                parameters.SetParameter("_ValidateOpen", validate);
                #endregion
            }
            catch (Exception ex)
            {
                // Any failure, including a missing parameter, ends as a cancel whose message is
                // the exception text.
                cancel = true;
                cancelMessage = ex.Message;
            }
            // Reached after the last case or after a cancel. The early exits above return before
            // this line.
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
