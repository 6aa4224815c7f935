using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{

    /// <summary>
    /// Gibt die Collection für ChargeSerienNummer in der NHW-Etikettenmaske, Tabpabe "mehrere Etiketten drucken" zurück.
    /// </summary>
    public class ChargeSerienNrItemCollection : KeyedCollection<string, ChargeSerienNrItem>
    {
        /// <summary>
        /// Items are keyed by CollectionKey, so adding a second item with the same key throws an
        /// ArgumentException, and a key changed after adding is not re-indexed.
        /// </summary>
        protected override string GetKeyForItem(ChargeSerienNrItem item)
        {
            return item.CollectionKey;
        }

        /// <summary>
        /// Adds one by one. If a duplicate key throws partway, the items added before it stay in
        /// the collection. A null sequence throws on enumeration.
        /// </summary>
        public void AddRange(IEnumerable<ChargeSerienNrItem> collection)
        {
            foreach (var item in collection)
                Add(item);
        }
        public void AddRange(List<ChargeSerienNrItem> collection)
        {
            foreach (var item in collection)
                Add(item);
        }
    }

    public class ChargeSerienNrItem
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string EANNummer { get; set; }
        public short Chargenpflicht { get; set; }
        public short Nachweispflicht { get; set; }
        public short Dezimalstellenbasis { get; set; }

        /// <summary>
        /// Gibt die eigentliche ChargenSerie-Nr.
        /// </summary>
        public string ChargeSerienNr { get; set; }
        public ChargeSerienNrModes ChargeSerienNrModus { get; set; }
        public DateTime Verfallsdatum { get; set; }

        /// <summary>
        /// Kann bei der Charge eine Menge hinterlegt sein und 
        /// automatisch beim Druck von Etiketten übernommen werden.
        /// </summary>
        public decimal Menge { get; set; }
        public int ConfigId { get; set; }


        /// <summary>
        /// Gibt den Primary Key für die Collection zurück.
        /// </summary>
        public string CollectionKey
        {
            // The key joins article, variant, batch or serial number, mode as its integer value
            // and config id with "::", for example "4711::3::CH01::1::12". Two items that agree in
            // all five parts clash in the collection.
            get { return string.Format("{0}::{1}::{2}::{3}::{4}", Artikelnummer, AuspraegungId, ChargeSerienNr, (int)ChargeSerienNrModus, ConfigId); }
        }
    }
}
