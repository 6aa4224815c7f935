/*
 * Holds stock quantities for one item number, variant id and date, and builds a colon-joined text
 * key from those three values. Merge adds another instance's quantities into this one, and Clone
 * gives an independent copy since every field is a value type or string.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    /// <summary>
    /// Represents the stock figures for a specific item, variant and date
    /// </summary>
    public class Artikelbestand
    {
        public Artikelbestand()
        {
        }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public DateTime Datum { get; set; }
        public decimal AvailableBestand { get; set; }
        public decimal AvailableBestandLoaded { get; set; }
        public decimal ProducibleBestand { get; set; }
        public decimal LastWirkung { get; set; }
        public decimal LastWirkungBestand { get; set; }

        /// <summary>
        /// For example, 5 available plus 3 producible gives 8; AvailableBestandLoaded is left out.
        /// </summary>
        public decimal AvailableBestandSum
        {
            get { return this.AvailableBestand + this.ProducibleBestand; }
        }

        [SqlIgnoreProperty]
        public String CollectionKey
        {
            get
            {
                // A null, empty or whitespace item number throws rather than yielding a key.
                if (!String.IsNullOrWhiteSpace(Artikelnummer))
                    return GetCollectionKey(this.Artikelnummer, this.AuspraegungId, this.Datum);

                throw new InvalidOperationException("Please define Item first");
            }
        }

        /// <summary>
        /// The date part uses the current culture's default DateTime format.
        /// </summary>
        [SqlIgnoreProperty]
        public static String GetCollectionKey(string artikelnummer, int auspraegungId, DateTime date)
        {
            //Artikelnummer, Auspraegung, Date
            return $"{artikelnummer}:{auspraegungId}:{date}";
        }

        public Artikelbestand Clone()
        {
            return (Artikelbestand)MemberwiseClone();
        }

        /// <summary>
        /// Key fields are neither compared nor changed; a null item throws.
        /// </summary>
        public void Merge(Artikelbestand item)
        {
            this.AvailableBestand += item.AvailableBestand;
            this.AvailableBestandLoaded += item.AvailableBestandLoaded;
            this.LastWirkung += item.LastWirkung;
            this.LastWirkungBestand += item.LastWirkungBestand;
            this.ProducibleBestand += item.ProducibleBestand;

        }
    }
}
