/*
 * Wraps an ArtikelBestandItem as a display row that adds a formatted stock text.
 * ToArtikelInfoLagerbestand builds such a row by copying the listed properties of a source item.
 */
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.ViewModels
{
    internal class ArtikelInfoLagerbestand : ArtikelBestandItem
    {
        public string BestandDisplay
        {
            get
            {
                // A fractional stock with zero configured decimals is shown with two decimals
                // instead. For example, 3.5 with Dezimalstellen 0 gives "3.50" rather than a
                // rounded whole number, while 3 with 0 gives "3". Grouping and separators follow
                // the current culture.
                short dezimalstellen = Dezimalstellen;
                if (System.Math.Ceiling(Bestand) != Bestand && dezimalstellen == 0)
                    dezimalstellen = 2;
                return Bestand.ToString($"N{dezimalstellen}");
            }
        }

        /// <summary>
        /// Builds a new instance field by field from the source, which must not be null. Properties
        /// not listed here keep their default values.
        /// </summary>
        public static ArtikelInfoLagerbestand ToArtikelInfoLagerbestand(ArtikelBestandItem artikelBestandItem)
        {
            return new ArtikelInfoLagerbestand
            {
                Artikelnummer = artikelBestandItem.Artikelnummer,
                Auspraegung1Text = artikelBestandItem.Auspraegung1Text,
                Auspraegung2Text = artikelBestandItem.Auspraegung2Text,
                AuspraegungId = artikelBestandItem.AuspraegungId,
                AuspraegungText = artikelBestandItem.AuspraegungText,
                Bestand = artikelBestandItem.Bestand,
                Beziechnung1 = artikelBestandItem.Beziechnung1,
                Beziechnung2 = artikelBestandItem.Beziechnung2,
                Chargen = artikelBestandItem.Chargen,
                Seriennummern = artikelBestandItem.Seriennummern,
                Dezimalstellen = artikelBestandItem.Dezimalstellen,
                IstSperrlager = artikelBestandItem.IstSperrlager,
                Kurzbezeichnung = artikelBestandItem.Kurzbezeichnung,
                LagerplatzId = artikelBestandItem.LagerplatzId,
                Matchcode = artikelBestandItem.Matchcode,
                Mengeart = artikelBestandItem.Mengeart,
                Mengeneinheit = artikelBestandItem.Mengeneinheit
            };
        }
    }
}
