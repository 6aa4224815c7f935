/*
 * Validates an account-article record entered in the form before it is saved. The macro reads each
 * field from the named parameters into a KontoArtikelItem, computes its Selektivitaet and passes
 * it to KontoArtikelHelper.Validate. Only a valid, active record is then checked with
 * ValidateDuplicate for overlaps. Overlap messages and non-fatal validation messages go back in
 * the _Warnungen string parameter. Validation errors cancel the macro with the error text as the
 * cancel message, and any exception is logged and also cancels.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel
{
    public class KontoArtikelCheckDuplicates : MacroProcessBase
    {
        /// <summary>
        /// Used as the macro name in the error log written by the catch block.
        /// </summary>
        protected override string Name => nameof(KontoArtikelCheckDuplicates);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, 
            ref string cancelMessage)
        {
            string sWarnung = null;
            string sFehler = null;

            try
            {
                bool IsInsert = (parameters.TryGetItem("_IsRecordInsert")?.Value).ToBoolean();

                // Datensatz aus Oberfläche beschreiben
                int Id = (int)((parameters.TryGetItem("ID")?.Value).ToInt32());

                var KtoArt = parameters.TryGetItem("KtoArt")?.Value?.FormatUnQuoted();

                string g = parameters.TryGetItem("Landgruppe")?.Value;
                // An empty or missing Landgruppe becomes null instead of zero, so an unset group
                // stays distinct from group 0. AuspraegungID and Unbefristet below follow the same
                // pattern, and a null Unbefristet is stored as false in the item.
                var Landgruppe = (!string.IsNullOrEmpty(g)) ? g.ToInt32() : (int?)null;

                var Land = parameters.TryGetItem("Land")?.Value?.FormatUnQuoted();

                var KtoGruppe = parameters.TryGetItem("KtoGruppe")?.Value?.FormatUnQuoted();

                var Kto = parameters.TryGetItem("Kto")?.Value?.FormatUnQuoted();

                var ArtikelgruppeVon = parameters.TryGetItem("ArtikelgruppeVon")?.Value?.FormatUnQuoted();

                var ArtikelgruppeBis = parameters.TryGetItem("ArtikelgruppeBis")?.Value?.FormatUnQuoted();

                var Artikelnummer = parameters.TryGetItem("Artikelnummer")?.Value?.FormatUnQuoted();

                string a = parameters.TryGetItem("AuspraegungID")?.Value;
                var AuspraegungID = (!string.IsNullOrEmpty(a)) ? a.ToInt32() : (int?)null;

                var ArtikelVariante = parameters.TryGetItem("ArtikelVariante")?.Value?.FormatUnQuoted();
                var Modus = (parameters.TryGetItem("Modus")?.Value).ToInt16();
                string um = parameters.TryGetItem("Unbefristet")?.Value;
                var Unbefristet = (!string.IsNullOrEmpty(um)) ? um.ToBoolean() : (bool?)null;
                var DatumVon = ((DateTime?)(parameters.TryGetItem("DatumVon")?.Value).ToDateTime());
                // Dates that IsValidDateTime rejects are stored as null, so the item carries no
                // date rather than a placeholder.
                if (!DatumVon.Value.IsValidDateTime()) DatumVon = null;
                var DatumBis = ((DateTime?)(parameters.TryGetItem("DatumBis")?.Value).ToDateTime());
                if (!DatumBis.Value.IsValidDateTime()) DatumBis = null;
                var Aktiv = ((parameters.TryGetItem("Aktiv")?.Value).ToBoolean());
                var Kommentar = parameters.TryGetItem("Kommentar")?.Value?.FormatUnQuoted();
                var Liefermenge = ((decimal)(parameters.TryGetItem("LiefermengeMaximal")?.Value).ToDecimal());
                var MeldungEmailAdresse = parameters.TryGetItem("MeldungEmailAdresse")?.Value?.FormatUnQuoted();
                // The integer is cast straight to the enum, so any number, including one with no
                // named member, passes through unchecked.
                var MeldungModus = (Konstanten.KontoArtikelMeldungModes)((parameters.TryGetItem("MeldungModus")?.Value).ToInt32());
                var Registriernummer = parameters.TryGetItem("Registriernummer")?.Value?.FormatUnQuoted();
                var Warnungen = string.Empty;
                var Validierungsfehler = string.Empty;

                var newData = new KontoArtikelItem
                {
                    Id = Id,
                    Mandant = Mandant.Id,
                    KtoArt= KtoArt,
                    Landgruppe = Landgruppe,
                    Land = Land,
                    KtoGruppe = KtoGruppe,
                    Kto = Kto,
                    ArtikelgruppeVon = ArtikelgruppeVon,
                    ArtikelgruppeBis = ArtikelgruppeBis,
                    Artikelnummer = Artikelnummer,
                    AuspraegungId = AuspraegungID,
                    ArtikelVariante = ArtikelVariante,
                    Modus = Modus,
                    DatumVon = DatumVon,
                    DatumBis = DatumBis,
                    Unbefristet = Unbefristet ?? false,
                    Aktiv = Aktiv,
                    Kommentar = Kommentar,
                    LiefermengeMaximal = Liefermenge,
                    MeldungEmailAdresse = MeldungEmailAdresse,
                    MeldungModus = MeldungModus,
                    Registriernummer = Registriernummer
                };

                // Runs after the initializer, so the calculation sees every field already set on
                // newData.
                newData.Selektivitaet = newData.CalculateSelektivitaet();

                // Validiert die Eingaben.
                bool Valid = KontoArtikelHelper.Validate(Mandant, IsInsert, newData,
                    out sFehler);

                // sFehler carries both outcomes. It holds the error text when Validate returns
                // false and an optional warning when it returns true.
                if (!Valid)
                {
                    Validierungsfehler = sFehler;
                }
                else
                {
                    if (!string.IsNullOrEmpty(sFehler))
                        Warnungen = sFehler;
                }

                // Prüft ob überschneidungen vorliegen.
                if (Aktiv)
                {
                    // Overlaps are checked only for active, valid records, so inactive or invalid
                    // ones skip the duplicate check and add no overlap warning.
                    if (Valid)
                    {
                        if (!KontoArtikelHelper.ValidateDuplicate(Mandant, IsInsert, newData,
                        out sWarnung))
                        {
                            // Warnings are joined by a newline: an existing "W1" and a new "W2"
                            // give "W1", a newline, then "W2", while an empty Warnungen yields
                            // just "W2".
                            Warnungen = (string.IsNullOrWhiteSpace(Warnungen)) ? sWarnung : Warnungen + Environment.NewLine + sWarnung;
                        }
                    }
                }

                var oParameters = new NamedParameters();

                // On this path Warnungen is always empty, because warnings are only gathered when
                // Validate succeeds. So _Warnungen is sent as an empty string alongside the
                // cancel.
                if (!string.IsNullOrWhiteSpace(Validierungsfehler))
                {
                    oParameters.Add(new NamedParameter("_Warnungen", Warnungen,
                    Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    cancel = true;
                    cancelMessage = Validierungsfehler;
                    return oParameters;
                }

                oParameters.Add(new NamedParameter("_Warnungen", Warnungen,
                    Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                cancel = false;
                // Validierungsfehler is null, empty or whitespace here, and that value becomes the
                // cancel message.
                cancelMessage = Validierungsfehler;
                return oParameters;
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error($"Macroprocess '{Name}': {ex.Message}");
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                // Returns the incoming parameters unchanged rather than a set with _Warnungen.
                return parameters;
            }
        }

        /// <summary>
        /// No preparation is needed, since all work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
