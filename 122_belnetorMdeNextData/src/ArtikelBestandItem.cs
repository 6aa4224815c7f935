/*
 * Holds one article variant's stock at a storage place as a plain data object, with its batch and
 * serial number lists attached. It also derives a display string for the quantity from the
 * configured decimal places.
 */
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    public class ArtikelBestandItem
    {
        public string Artikelnummer { get; set; }
        public string Beziechnung1 { get; set; }
        public string Beziechnung2 { get; set; }
        public string Matchcode { get; set; }
        public int AuspraegungId { get; set; }
        public string Auspraegung1Text { get; set; }
        public string Auspraegung2Text { get; set; }
        public string AuspraegungText { get; set; }
        public decimal Bestand { get; set; }
        /// <summary>
        /// Formats Bestand with Dezimalstellen places. If the quantity has a fraction but zero
        /// places are configured, two places are used instead so the fraction isn't rounded away.
        /// For example, Bestand 3.5 with Dezimalstellen 0 gives "N2" and shows 3.50, while Bestand
        /// 3 stays "3". Separators follow the current culture.
        /// </summary>
        public string BestandDisplay
        {
            get
            {
                var des = Dezimalstellen;
                if (System.Math.Ceiling(Bestand) != Bestand && des == 0)
                    des = 2;

                return Bestand.ToString($"N{des}");
            }
        }
        public short Mengeart { get; set; }
        public string Mengeneinheit { get; set; }
        public short Dezimalstellen { get; set; }
        public int LagerplatzId { get; set; }
        public string Kurzbezeichnung { get; set; }
        public bool IstSperrlager { get; set; }

        public List<ChargeBestandItem> Chargen { get; set; }
        public List<SeriennummerItem> Seriennummern { get; set; }
    }
}
