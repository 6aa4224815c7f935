/*
 * Keeps the batch cost records of one client in a dictionary keyed by CollectionKey of article,
 * characteristic and batch. A record is loaded from ChargenKostenData on first request, or changed
 * records are loaded in bulk. GetDirtyKosten yields the cached records that report themselves
 * dirty. ResetCache empties the store, so later lookups read the database again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    /// <summary>
    /// klasse speichert Chargenkosten im Cache, im init verfahren werden dann nur die geänderten (falls vorhanden) geladen
    /// </summary>
    public class ChargeKostenCachedProvider
    {
        private readonly Dictionary<string, ChargenKostenItem> _chargenKosten;
        private readonly Mandant _man;

        public ChargeKostenCachedProvider(Mandant man)
        {
            _man = man ?? throw new ArgumentNullException("man");
            _chargenKosten = new Dictionary<string, ChargenKostenItem>();
        }

        /// <summary>
        /// The result is evaluated lazily over the dictionary, so it must be fully enumerated
        /// before further entries are added.
        /// </summary>
        public IEnumerable<ChargenKostenItem> GetDirtyKosten()
        {
            return _chargenKosten.Values.Where(item => item.IsDirty);
        }


        public ChargenKostenItem GetChargeKosten(string artikel, int auspraegungId, string charge)
        {
            var collectionKey = ChargenKostenItem.CollectionKey(artikel, auspraegungId, charge);
            if (_chargenKosten.ContainsKey(collectionKey))
                return _chargenKosten[collectionKey];

            var item = ChargenKostenData.Get(_man, artikel, auspraegungId, charge);
            // Records that are not found are not cached, so every lookup for them queries the
            // database again.
            if (item == null)
                return null;

            //add to cache
            _chargenKosten.Add(collectionKey, item);

            return item;
        }

        public void InitDirtyKostenFromDatabase()
        {
            //init cache with dirty entities
            var chargenKosten = ChargenKostenData.GetChargenKostenGeandert(_man);

            foreach (var chargenKostenItem in chargenKosten)
            {
                var collectionKey = ChargenKostenItem.CollectionKey(chargenKostenItem.Artikel, chargenKostenItem.AuspraegungId, chargenKostenItem.Charge);
                // An entry that is already cached keeps its in-memory instance, so local changes
                // are not replaced by the database copy.
                if (_chargenKosten.ContainsKey(collectionKey))
                {
                    continue;
                }
                _chargenKosten.Add(collectionKey, chargenKostenItem); 
            }
        }

        public void ResetCache()
        {
            _chargenKosten.Clear();
        }

    }
}
