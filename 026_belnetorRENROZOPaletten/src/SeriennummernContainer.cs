/*
 * Holds the serial numbers of a pallet position and converts them from and to the shared
 * SeriennummerPositionItemCollection. Merge adds incoming numbers and refuses any that are already
 * present, comparing without regard to case.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared;

namespace belnetor.RENROZO.Paletten
{
    public class SeriennummerItem
    {
        public string Seriennummer { get; set; }
    }

    public class PalettePosSeriennummerItemCollection : List<PalettePosSerienNummerItem>
    {
        /// <summary>
        /// Klont die Seriennummernsliste.
        /// Neue Liste bleibt "dirty", aktualisiert somit auch den Gesamtstatus der Kollektion.
        /// </summary>
        /// <returns></returns>
        public PalettePosSeriennummerItemCollection Clone()
        {
            var result = new PalettePosSeriennummerItemCollection();
            // Each item goes through its own Clone, not just the list.
            foreach (var item in this)
                result.Add(item.Clone());
            return result;
        }

        public void Merge(SeriennummerPositionItemCollection seriennummern)
        {
            foreach (var sn in seriennummern)
            {
                // The comparison ignores case, so "sn-1" collides with "SN-1". Because newly added
                // items are checked too, a duplicate inside the incoming collection also throws.
                // Numbers merged before the throw stay in the list.
                var snInList = this.FirstOrDefault(c => c.Seriennummer.ToLower() == sn.Seriennummer.ToLower());
                if (snInList != null)
                    throw new InvalidOperationException("Seriennummer " + sn.Seriennummer + " bereits vorhanden.");

                Add(new PalettePosSerienNummerItem() { Seriennummer = sn.Seriennummer });
            }
        }

        public SeriennummerPositionItemCollection ToSeriennummerPositionItemCollection()
        {
            var result = new SeriennummerPositionItemCollection();
            // Only the number itself is carried over.
            foreach (var sn in this)
                result.Add(new SeriennummerPositionItem() { Seriennummer = sn.Seriennummer });

            return result;
        }
    }

}
