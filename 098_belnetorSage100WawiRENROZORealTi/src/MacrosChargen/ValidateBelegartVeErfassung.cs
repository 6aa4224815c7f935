/*
 * Decides whether the shipping-unit entry dialog should open and writes that decision into the
 * "_ValidateOpen" parameter of the collection it receives and returns. Execute first requires four
 * named parameters. For a manual call it sets true directly. Otherwise it sets the result of the
 * document-type check from BelegartHelper combined with the article check from PalettenHelper. Any
 * exception becomes a cancel with its message instead of leaving the macro.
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
    /// Makro zum prüfen ob ein <see cref="BelegArt"/> Versandeinheiten Erfassung erfordert
    /// (Wird die Belegart beim Verpackungsauftrag verwendet?)
    /// </summary>
    public class ValidateBelegartVeErfassung : MacroProcessBase
    {
        protected override string Name
        {
            get { return "ValidateBelegartVeErfassung"; }
        }

        /// <summary>
        /// The parameter collection is returned on every path, including after a cancel, so the
        /// caller always gets its own instance back.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Both out values are reset first, so values passed in by the caller are not left
                // standing after a successful run.
                cancel = false;
                cancelMessage = string.Empty;
                #region ###### Validate Parameters ######

                // Only the presence of each name is checked, not its value; a missing one throws
                // ArgumentNullException, and the catch below turns that into a cancel.
                if (!parameters.Any(p => p.Name == "_Kennzeichen")) throw new ArgumentNullException("Kennzeichen");
                if (!parameters.Any(p => p.Name == "_Erfassungsart")) throw new ArgumentNullException("Erfassungsart");
                if (!parameters.Any(p => p.Name == "_IstManuell")) throw new ArgumentNullException("IstManuell");
                if (!parameters.Any(p => p.Name == "_ValidateOpen")) throw new ArgumentNullException("ValidateOpen");
                #endregion
                // A manual opening skips both checks, although Kennzeichen and Erfassungsart must
                // still be present for the checks above to pass.
                if (ConversionHelper.ToBoolean(parameters.TryGetItem("_IstManuell").Value))
                {
                    parameters.SetParameter("_ValidateOpen", true);
                }
                else
                {
                    var paraKennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
                    // The value is read as a 16-bit integer and cast to the enum; the cast itself
                    // does not check that the number is a defined member.
                    var paraErfassungsart = (Erfassungsart)ConversionHelper.ToInt16(parameters.TryGetItem("_Erfassungsart").Value);

                    #region ###### Validate BelegArt ######
                    
                    // The article check only runs when the document type requires entry. For
                    // example, type true and article false gives false, and type false gives false
                    // without asking about the article.
                    var validate = BelegartHelper.VersandeinheitenErfassung(Mandant, paraKennzeichen, paraErfassungsart);
                    if (validate)
                    {
                        // Finale Validierung: Prüfen ob Artikel überhaupt VE-Logik hat
                        validate = PalettenHelper.IstVersandeinheitenArtikel(Mandant, ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value));
                    }
                    // False is written as well, overwriting whatever value the caller passed in.
                    parameters.SetParameter("_ValidateOpen", validate);
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // The exception text becomes the cancel message shown to the caller.
                cancel = true;
                cancelMessage = ex.Message;
            }
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
