/*
 * Line row of ELBELORDispostapelPositionen, saved and deleted by Mandant and ID and tied to its
 * header through Stapelkennung. DispostapelData deletes a line only while its Menge is above 0.
 */
using System;

namespace belnetor.Disposition.Dispostapel
{
    public class DispostapelPositionItem
    {
        public DispostapelPositionItem()
        { }
        public short Mandant { get; set; }
        public int ID { get; set; }
        public string Stapelkennung { get; set; }
        public string Lieferant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public decimal MengeBasis { get; set; }
        public decimal Menge { get; set; }
        public decimal Einzelpreis { get; set; }
        public decimal Rabatt { get; set; }
        public short Preiseinheit { get; set; }
        public decimal MengeEKUmrechnung { get; set; }
        public DateTime Liefertermin { get; set; }
    }
}
