/*
 * Holds a quantity per article variant, and VariantenItemCollection keys each item by
 * VariantenItem.CollectionKey. As a result, two items with the same article number and variant ID
 * cannot both be in the collection.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class VariantenItem 
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public int Menge { get; set; }

        /// <summary>
        /// For example, article "A1" with AuspraegungId 5 gives the key "A1::5". Menge is not part
        /// of the key, and a null Artikelnummer formats as an empty part.
        /// </summary>
        public string CollectionKey
        {
            get { return string.Format("{0}::{1}", Artikelnummer, AuspraegungId); }

        }
    }

    /// <summary>
    /// Gibt die Collection für die Variantenausprägung in der NHW-Etikettenmaske, Tabpabe "mehrere Etiketten drucken" zurück.
    /// </summary>
    public class VariantenItemCollection : KeyedCollection<string, VariantenItem>
    {
        /// <summary>
        /// The key is taken when an item is added, so changing Artikelnummer or AuspraegungId
        /// afterwards leaves the stored key stale.
        /// </summary>
        protected override string GetKeyForItem(VariantenItem item)
        {
            return item.CollectionKey;
        }

        /// <summary>
        /// Items are added one by one. A duplicate key makes Add throw ArgumentException, and the
        /// items added before it stay in the collection.
        /// </summary>
        public void AddRange(IEnumerable<VariantenItem> collection)
        {
            foreach (var item in collection)
                Add(item);
        }

        public void AddRange(List<VariantenItem> collection)
        {
            foreach (var item in collection)
                Add(item);
        }
    }
}
