/*
 * Filters a stock collection to the entries dated on or after a given day; when none qualify, the
 * collection's last entry is returned alone.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions
{
    public static class ArtikelBestandCollectionExt
    {
        public static IEnumerable<Artikelbestand> DateFromOrLast(this ArtikelBestandCollection artikelbestandCollection, System.DateTime abDatum)
        {
            if (artikelbestandCollection.Count == 0)
                return artikelbestandCollection;

            // Only the date parts are compared, so times of day are ignored, and an empty
            // collection has already been returned unchanged.
            var _items = artikelbestandCollection.Where(x => x.Datum.Date >= abDatum.Date).ToList();
            // Letztes Element, wenn gesuchtes Datum zu klein
            var result = _items.Count != 0 ? _items : new List<Artikelbestand> { artikelbestandCollection.Last() };

            return result;
        }
    }
}
