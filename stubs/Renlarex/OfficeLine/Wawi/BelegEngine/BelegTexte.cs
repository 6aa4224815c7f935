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
    }
}
