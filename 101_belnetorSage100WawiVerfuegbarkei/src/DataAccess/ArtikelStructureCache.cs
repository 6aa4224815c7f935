/*
 * Caches article structures per article number, characteristic and variant. Each one is loaded
 * once through ArtikelStructureData, with a fallback to a bare structure without resources when
 * none is returned.
 */
using System.Collections.Generic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Renlarex.OfficeLine.Engine;
using belnetor.Shared.Data;
using System;
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    public class ArtikelStructureCache
    {
        private readonly Dictionary<string, ArtikelStructure> _artikelCache;

        public ArtikelStructureCache()
        {
            _artikelCache = new Dictionary<string, ArtikelStructure>();
        }

        public ArtikelStructure GetArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegung, string variante, string standort = null, DateTime? liefertermin = null)
        {
            var key = string.Format("{0}:{1}:{2}", artikel.Artikelnummer, auspraegung, variante);
            if (_artikelCache.ContainsKey(key)) return _artikelCache[key];

            var artStructure = ArtikelStructureData.GetArtikelStructure(man, artikel, auspraegung, variante);

            if (artStructure == null)
                artStructure = new ArtikelStructure(artikel, auspraegung, variante);

            // Standort and Liefertermin are not part of the key and are set only when the entry is
            // created. Later calls with other values therefore get the first ones.
            artStructure.Standort = standort;
            artStructure.Liefertermin = liefertermin;
            _artikelCache.Add(key, artStructure);

            return _artikelCache[key];
        }
    }
}
