/*
 * Builds one stock collection per collection key from warehouse stock and incoming receipts, and
 * serves planning calls against those collections. Init must run first: it stores the client
 * config and article lookup, then creates a collection from each stock entry. It then merges each
 * receipt group into its key's collection, creating the collection when needed. Every other method
 * looks a collection up by key and delegates to it, and Pull also passes on the config's MHD
 * exclusion flag.
 */
using belnetor.Shared;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Disposition
{
    public class BestandManager
    {
        private static Logger _logger = LogManager.GetCurrentClassLogger();

        public Dictionary<string, BestandCollection> Bestaende { get; private set; }
        public Dictionary<string, DisBestandItem> LagerBestaende { get; private set; }
        public Dictionary<string, List<DisZugangItem>> Zugaenge { get; private set; }

        private Dictionary<string, DisArtikel> _artikelItems;
        private MandantConfig _manConfig;

        public void Init(MandantConfig manConfig, Dictionary<string, DisArtikel> artikelItems, Dictionary<string, DisBestandItem> bestaende, Dictionary<string, List<DisZugangItem>> zugaenge)
        {
            _manConfig = manConfig;
            _artikelItems = artikelItems;
            LagerBestaende = bestaende;
            // Init rebuilds the collections from scratch, so calling it again discards all earlier
            // Pull and Add effects.
            Bestaende = new Dictionary<string, BestandCollection>();

            foreach (var bestand in LagerBestaende)
            {
                var bestandCollection = new BestandCollection(bestand.Key)
                {
                    SicherheitsMenge = bestand.Value.SicherheitsMenge,
                    WiederVerfuegbarDatum = bestand.Value.WiederVerfuegbarDatum
                };
                bestandCollection.AddBestaende(bestand.Value.ToBestandItems());

                Bestaende.Add(bestand.Key, bestandCollection);
            }

            foreach (var zuGang in zugaenge)
            {
                // The article key comes from the group's first receipt only: trimmed number, colon
                // and Ausprägung, lowercased, so " A100 " with 7 gives "a100:7". An empty group
                // throws at First().
                if (!_artikelItems.ContainsKey($"{zuGang.Value.First().Artikelnummer.Trim()}:{zuGang.Value.First().AuspraegungID}".ToLower()))
                {
                    var text = $"{zuGang.Value.First().Artikelnummer}:{zuGang.Value.First().AuspraegungID}".ToLower();
                    _logger.Error($"Artikel {text} nicht in Artikel-Collection vom Bestand-Manager vorhanden (Artikel ggfs. nicht mehr aktiv.");
                    // A missing article skips the whole group, so none of its receipts reach any
                    // collection.
                    continue;
                }
                var artikel = _artikelItems[$"{zuGang.Value.First().Artikelnummer.Trim()}:{zuGang.Value.First().AuspraegungID}".ToLower()];

                BestandCollection collection;
                if (!Bestaende.TryGetValue(zuGang.Key, out collection))
                {
                    // A key that has receipts but no stock gets a collection without
                    // SicherheitsMenge being set.
                    collection = new BestandCollection(zuGang.Key);
                    Bestaende.Add(zuGang.Key, collection);
                }

                foreach (var zugang in zuGang.Value)
                {
                    collection.AddBestand(zugang.ToBestandItem(artikel));
                }

                // MaxZugangDate is taken from the collection's entries as a whole, not only from
                // this group's receipts.
                collection.MaxZugangDate = collection.Max(b => b.Value.ValidFrom);
            }
        }

        public void SetTopLevelBestand(string collectionKey, decimal menge, DateTime zuTermin)
        {
            // An unknown key throws KeyNotFoundException, here and in every keyed method below.
            var collection = Bestaende[collectionKey];
            collection.SetTopLevelBestand(menge, zuTermin);
        }

        public List<BestandItem> Pull(string collectionKey, DateTime forTerminGeplant, decimal mengeRequired)
        {
            var collection = Bestaende[collectionKey];
            return (collection.Pull(mengeRequired, forTerminGeplant, _manConfig.MhdAusschliessen));
        }

        public void Add(string collectionKey, BestandItem bestand)
        {
            var collection = Bestaende[collectionKey];
            collection.AddBestand(bestand);
        }

        public void Add(string collectionKey, IEnumerable<BestandItem> bestaende)
        {
            var collection = Bestaende[collectionKey];
            collection.AddBestaende(bestaende);
        }

        public DateTime MaxZugang(string collectionKey)
        {
            return Bestaende[collectionKey].MaxZugangDate;
        }
        public decimal GetSicherheitsMenge(AutoDispoItem item)
        {
            // An unset safety quantity counts as 0.
            return Bestaende[item.CollectionKey].SicherheitsMenge ?? 0;
        }

        public void BlockSicherheitsMenge(AutoDispoItem item)
        {
            Bestaende[item.CollectionKey].IsBlockedBySicherheitsBestand = true;
        }
    }
}
