/*
 * Decides the value of the "_ValidateOpen" parameter for a macro call. Manual entries always get
 * true. Otherwise the Kennzeichen and Erfassungsart decide through BelegartHelper whether the
 * movement has a rental effect, and only then is the article read. In that case both its
 * USER_IstVerleihartikel and USER_VerleihungPartiepflicht fields must be true. Any exception, such
 * as a missing required parameter or an unknown article, sets cancel and returns its message.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verleihung.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Verleihung.RealTimeData.Macros
{
    /// <summary>
    /// Runs as a macro process under the name given by Name; all work happens in Execute, and
    /// Prepare does nothing.
    /// </summary>
    public class ValidateBelegartVerleihung : MacroProcessBase
    {
        protected override string Name => "ValidateBelegartVerleihung";

        protected override NamedParameters Execute
        (
            NamedParameters parameters,
            ref Boolean cancel,
            ref String cancelMessage
        )
        {
            try
            {
                // Reset first, so a successful run reports no cancellation whatever values came
                // in.
                cancel = false;
                cancelMessage = String.Empty;

                // All four parameters must be present; a missing one throws, and the catch turns
                // that into cancel plus message. _Artikelnummer is not checked here.
                if (!parameters.Any(p => p.Name == "_Kennzeichen"))
                    throw new ArgumentNullException("Kennzeichen");
                if (!parameters.Any(p => p.Name == "_Erfassungsart"))
                    throw new ArgumentNullException("Erfassungsart");
                if (!parameters.Any(p => p.Name == "_IstManuell"))
                    throw new ArgumentNullException("IstManuell");
                if (!parameters.Any(p => p.Name == "_ValidateOpen"))
                    throw new ArgumentNullException("ValidateOpen");

                // A manual entry short-circuits: _ValidateOpen becomes true without consulting the
                // Belegart or the article.
                if (ConversionHelper.ToBoolean(parameters.TryGetItem("_IstManuell").Value))
                {
                    parameters.SetParameter("_ValidateOpen", true);
                    return parameters;
                }

                var kennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
                Erfassungsart erfassungsart = (Erfassungsart)ConversionHelper.ToInt16(parameters.TryGetItem("_Erfassungsart").Value);
                var wirkung = BelegartHelper.VerleihungBewegungWirkung(Mandant, kennzeichen, erfassungsart);
                // None means no rental effect for this Kennzeichen and Erfassungsart, so
                // _ValidateOpen ends up false without reading the article.
                var istVerleihung = wirkung != EnumVerleihung.VerleihWirkung.None;

                if (istVerleihung)
                {
                    var artikelNummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
                    var device = (GenericDevice)Mandant.MainDevice;
                    // Read through the main device's open connection and transaction; a null
                    // result throws OfficeLineException 25020 naming the article number.
                    var artikel = belnetor.Shared.Data.ArtikelData.Get(device.RealConnection(), device.RealTransaction(), Mandant.Id, artikelNummer, true)
                        ?? throw new Renlarex.OfficeLine.Shared.OfficeLineException(25020, $"Artikel {artikelNummer} nicht gefunden.");
                    istVerleihung = ConversionHelper.ToBoolean(artikel.UserDefinedFields["USER_IstVerleihartikel"].Value);

                    // Both fields must be true: for example, USER_IstVerleihartikel true with
                    // USER_VerleihungPartiepflicht false yields false.
                    if (istVerleihung)
                    {
                        istVerleihung = ConversionHelper.ToBoolean(artikel.UserDefinedFields["USER_VerleihungPartiepflicht"].Value);
                    }
                }

                parameters.SetParameter("_ValidateOpen", istVerleihung);

                return parameters;
            }
            catch (Exception ex)
            {
                // Failures are reported through the ref outputs rather than rethrown, and
                // parameters is returned as received, since every throw above comes before any
                // SetParameter call.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
