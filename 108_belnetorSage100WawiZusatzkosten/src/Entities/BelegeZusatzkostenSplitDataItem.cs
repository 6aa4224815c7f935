/*
 * Defines two types with no link in code between them: a mutable per-position split record of an
 * additional cost, and Buchungen, a keyed collection of BuchungsItem objects. Buchungen gives each
 * item a string key the first time the item is keyed and stores that key on the item itself. On
 * Dispose it disposes every item before emptying itself.
 */
using System;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class BelegeZusatzkostenSplitDataItem
{
    public int? ReferenzBelPosID { get; set; }

    public int? ReferenzBelID { get; set; }

    public string ReferenzTyp { get; set; }

    public int AenderungsNr { get; set; }

    public short Mandant { get; set; }

    public int BelID { get; set; }     // Beleg ID/Handle

    public int ID { get; set; }  // Eindeutiger Key Primary Key

    public int SplitID { get; set; }  // Eindeutiger Key Primary Key

    public int BelPosID { get; set; }

    public float? Faktor { get; set; }

    public decimal? BetragEW { get; set; }    // Der Betrag einer Zusatzkosten für die jeweilige Belegposition (ggf. Summe von mehreren Artikeln)

    public bool IstBetragManuell { get; set; }

    public decimal? UmlageBasis { get; set; }

    public string UmlageBasisME { get; set; }

    public bool IstManuell { get; set; }

    public int? RahmenvertragId { get; set; }
    
}

public class Buchungen: System.Collections.ObjectModel.KeyedCollection<string, BuchungsItem>, IDisposable
{
    /// <summary>
    /// Running counter for generated keys. It only grows, so Clear or Remove never cause a
    /// generated key to be reused within one collection.
    /// </summary>
    private int _letzterIndex;
    private bool _disposedValue;

    protected override string GetKeyForItem(BuchungsItem item)
    {
        // Items that already carry a key keep it, and only keyless items get '#' plus the counter,
        // so the first two keyless items become '#1' and '#2'. The key is written back onto the
        // item, so adding the same item to another Buchungen keeps that key, and KeyedCollection
        // throws on a duplicate key.
        if (string.IsNullOrEmpty(item.CollectionKey))
        {
            _letzterIndex++;
            item.CollectionKey = string.Format("#{0}", _letzterIndex.ToString());
        }
        return item.CollectionKey;
    }

    public new void Add(BuchungsItem item)
    {
        base.Add(item);
    }

    public void RemoveByKey(string key)
    {
        Remove(key);
    }

    protected virtual void Dispose(bool disposing)
    {
        if (!_disposedValue)
        {
            if (disposing)
            {
                // Each item is disposed first, and the list is cleared only after the loop,
                // because removing items inside the foreach would invalidate the enumerator.
                foreach (BuchungsItem item in this)
                    item.Dispose();

                Clear();
            }
        }

        _disposedValue = true;
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
