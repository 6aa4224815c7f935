// Stand-in for the Renlarex host: document texts (Renlarex.OfficeLine.Wawi.BelegEngine.BelegTexte): placeholders in a text
// module are replaced by the document's values.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public static class BelegTexte
    {
        public static string ErsetzePlatzhalter(Mandant man, string text, Beleg beleg, string konto, string kontoCode, string briefanrede, string artikelnummer, string bezeichnung1, string positionsnummer)
        {
            if (string.IsNullOrEmpty(text)) return text;
            return text.Replace("{Konto}", konto).Replace("{KontoCode}", kontoCode).Replace("{Briefanrede}", briefanrede)
                .Replace("{Artikelnummer}", artikelnummer).Replace("{Bezeichnung1}", bezeichnung1).Replace("{Position}", positionsnummer)
                .Replace("{Belegnummer}", beleg?.BelegnummerFormatiert).Replace("{Belegdatum}", beleg?.Belegdatum.ToShortDateString());
        }

        /// <summary>The article's texts in a customer's language (151). The stand-in holds no translated article texts,
        /// so the master texts passed in stay as they are.</summary>
        public static void GetArtikeltexte(Mandant man, string artikelnummer, int auspraegungId, string kunde, string sprache,
            ref string bezeichnung1, ref string bezeichnung2, ref string dimensionstext, ref string langtext)
        {
        }
    }
}
