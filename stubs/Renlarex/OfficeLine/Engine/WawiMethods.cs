// Stand-in for the Renlarex host: helper methods of the merchandise management (Renlarex.OfficeLine.Engine.WawiMethods,
// reached as Mandant.WawiMethods). Document numbers are shown as the document engine shows them (Beleg.BelegnummerFormatiert).
using System.Globalization;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Engine
{
    public class WawiMethods
    {
        private readonly Mandant _man;
        private readonly GenericDevice _device;
        private readonly short _mandantId;

        public WawiMethods(Mandant man) { _man = man; _device = man?.MainDevice; _mandantId = man?.Id ?? 0; }

        /// <summary>Form used by the Wawi extension (169): device, company id and settings.</summary>
        public WawiMethods(GenericDevice device, short mandantId, PropertyManager properties) { _device = device; _mandantId = mandantId; }

        /// <summary>The separator between document year and number (company property 59022); without a row, "-".</summary>
        public string TrennzeichenBelegnummer => _man == null ? "-" : ConversionHelper.ToString(_man.PropertyManager.GetValue(59022) ?? "-");

        public string FormatBelegnummer(ref short belegjahr, ref int belegnummer) => belegnummer.ToString(CultureInfo.InvariantCulture);
        public string FormatBelegnummer(ref short belegjahr, ref int belegnummer, int belId) => FormatBelegnummer(ref belegjahr, ref belegnummer);
        /// <summary>A purchase document's number, shown as the sales one.</summary>
        public string FormatBelegnummerEK(short belegjahr, int belegnummer) => FormatBelegnummer(ref belegjahr, ref belegnummer);

        public string GetArtikelVariantenText(int auspraegungId) => GetArtikelVariantenText(auspraegungId, default(ArtikelVariantenTextType), null);
        /// <summary>The form the pallet label jobs (151) call, with a language: the variant's display text (the stand-in holds one language).</summary>
        public string GetArtikelVariantenText(int auspraegungId, bool mitBezeichnung, string trennzeichen, string sprache) => GetArtikelVariantenText(auspraegungId);

        /// <summary>The display text of a variant (ELBELORVariantenAnzeigeTexte.AuspraegungText); empty when there is none.</summary>
        public string GetArtikelVariantenText(int auspraegungId, ArtikelVariantenTextType textType, string artikelnummer)
        {
            var cmd = _device.GenericConnection.CreateSqlStringCommand("SELECT AuspraegungText FROM ELBELORVariantenAnzeigeTexte WHERE Mandant = @man AND AuspraegungID = @id");
            cmd.AppendInParameter("man", typeof(short), _mandantId);
            cmd.AppendInParameter("id", typeof(int), auspraegungId);
            return ConversionHelper.ToString(cmd.ExecuteScalar()) ?? string.Empty;
        }
    }
}
