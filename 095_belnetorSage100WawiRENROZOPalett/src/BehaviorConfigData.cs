/*
 * Builds BehaviorConfig objects that say how pallet stock reacts to a purchase or sales document
 * type, a production feedback type, a stock movement type or picking. Configs for document types
 * and stock movement types are cached in a shared dictionary. The code-based entry points first
 * check that cache, then resolve the type object and delegate to the type-based builder, which
 * fills and stores the entry. Production feedback and picking configs are built fresh on every
 * call. The stock effect is one of Zugang, Abgang, Umbuchung or ChangeNothing, and
 * ReverseLagerWirkung flips it.
 */
using System.Collections.Generic;
using belnetor.RENROZO.Paletten;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Engine;
using belnetor.RENROZO;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class BehaviorConfigData
    {
        /// <summary>
        /// Shared process-wide cache of configs keyed by prefix and code, e.g. "VK:VLS". Access is
        /// guarded by a lock and it is never cleared, so an entry stays fixed until restart.
        /// </summary>
        static readonly Dictionary<string, BehaviorConfig> _cache = new Dictionary<string, BehaviorConfig>();
        /// <summary>
        /// One lock guards both the read helper and the add helper, because the dictionary itself
        /// is not thread-safe.
        /// </summary>
        static readonly object _cacheLock = new object();

        static BehaviorConfig GetFromCache(string key)
        {
            lock (_cacheLock)
            {
                return _cache.ContainsKey(key) ? _cache[key] : null;
            }
        }

        static void Add2CacheIfNotExists(string key, BehaviorConfig config)
        {
            lock (_cacheLock)
            {
                // The first config stored for a key wins; an instance built by a racing caller is
                // discarded.
                if (!_cache.ContainsKey(key))
                    _cache.Add(key, config);
            }
        }

        public static BehaviorConfig GetAbf(Mandant man, Belegart belegart)
        {
            // Any Erfassungsart other than VerkaufAbf is keyed as EK, so the prefix lines up with
            // the keys GetVK and GetEK check.
            string following = belegart.Erfassungsart == Erfassungsart.VerkaufAbf ? "VK" : "EK";
            string cacheKey = $"{following}:{belegart.Kennzeichen}";

            BehaviorConfig config = GetFromCache(cacheKey);

            if (config != null)
                return config;

            // Starting values before the document type is applied: FreigabeStatusZulaessigModus 15
            // and the stock check set to Ignorieren.
            config = new BehaviorConfig
            {
                FreigabeStatusZulaessigModus = 15,
                PalettePruefBestand = PalettenBestandCheck.Ignorieren
            };
            config.SetLagerWirkung(PalLagerwirkung.ChangeNothing);

            // Maps the document type's stock effect: -1 gives Abgang, 1 gives Zugang and 0 gives
            // Umbuchung, while any other value keeps ChangeNothing. For example, a type with
            // LagerbuchungWirkung 1 ends up as Zugang.
            if (belegart.LagerbuchungWirkung == -1) config.SetLagerWirkung(PalLagerwirkung.Abgang);
            if (belegart.LagerbuchungWirkung == 1) config.SetLagerWirkung(PalLagerwirkung.Zugang);
            if (belegart.LagerbuchungWirkung == 0) config.SetLagerWirkung(PalLagerwirkung.Umbuchung);

            // When GetLagerwirtschaftLagerbestandNegativ(0) returns non-zero, the pallet stock
            // check switches from Ignorieren to Fehler.
            if (man.PropertyManager.PropertiesAllUsers.GetLagerwirtschaftLagerbestandNegativ(0) != 0)
                config.PalettePruefBestand = PalettenBestandCheck.Fehler;

            Add2CacheIfNotExists(cacheKey, config);

            // Reads back from the cache so that concurrent callers all receive the instance that
            // was stored first.
            return GetFromCache(cacheKey);
        }
        public static BehaviorConfig GetVK(Mandant man, string kennzeichen)
        {
            string cacheKey = "VK:" + kennzeichen;

            BehaviorConfig config = GetFromCache(cacheKey);

            if (config != null)
                return config;

            // On a cache miss the document type is loaded, and GetAbf builds and caches the entry
            // under VK plus the loaded type's Kennzeichen.
            Belegarten belegarten = new Belegarten();
            Belegart belegart = belegarten.Belegart(man, Erfassungsart.VerkaufAbf, kennzeichen);

            return GetAbf(man, belegart);
        }
        public static BehaviorConfig GetEK(Mandant man, string kennzeichen)
        {
            string cacheKey = "EK:" + kennzeichen;

            BehaviorConfig config = GetFromCache(cacheKey);

            if (config != null)
                return config;

            Belegarten belegarten = new Belegarten();
            // Same flow as GetVK, but the document type is resolved as EinkaufAbf.
            Belegart belegart = belegarten.Belegart(man, Erfassungsart.EinkaufAbf, kennzeichen);

            return GetAbf(man, belegart);
        }
        public static BehaviorConfig GetPpsRm(Mandant man, string kennzeichen)
        {
            return GetPpsRm(man, PpsKonstanten.RueckmeldungsTypFromKennzeichen(kennzeichen));
        }

        /// <summary>
        /// Not cached: each call returns a new config. Types 6 and 7 book pallets in, and type 2
        /// books them out with WithSplit set. Any other type gets no SetLagerWirkung call and keeps
        /// whatever BehaviorConfig starts with.
        /// </summary>
        public static BehaviorConfig GetPpsRm(Mandant man, short rueckmeldungsTyp)
        {
            BehaviorConfig config = new BehaviorConfig();

            switch (rueckmeldungsTyp)
            {
                case 6:
                case 7:
                    config.SetLagerWirkung(PalLagerwirkung.Zugang);
                    break;
                case 2:
                    config.SetLagerWirkung(PalLagerwirkung.Abgang);
                    config.WithSplit = true;
                    break;
            }
            return config;
        }

        /// <summary>
        /// Uses the same type mapping as GetPpsRm, except that other types return ChangeNothing
        /// explicitly; the two switches must be changed together.
        /// </summary>
        public static PalLagerwirkung GetLagerWirkungPpsRm(short rueckmeldungsTyp)
        {
            switch (rueckmeldungsTyp)
            {
                case 6:
                case 7:
                    return PalLagerwirkung.Zugang;
                case 2:
                    return PalLagerwirkung.Abgang;
            }
            return PalLagerwirkung.ChangeNothing;
        }

        /// <summary>
        /// Swaps Zugang and Abgang, keeps Umbuchung, and maps every other value to ChangeNothing.
        /// </summary>
        public static PalLagerwirkung ReverseLagerWirkung(PalLagerwirkung wirkung)
        {
            if (wirkung == PalLagerwirkung.Zugang) return PalLagerwirkung.Abgang;
            if (wirkung == PalLagerwirkung.Abgang) return PalLagerwirkung.Zugang;
            if (wirkung == PalLagerwirkung.Umbuchung) return PalLagerwirkung.Umbuchung;
            return PalLagerwirkung.ChangeNothing;
        }
        public static BehaviorConfig GetLager(Lagerbewegungsart lagerbewegungsart)
        {
            // Shares the "Lager:" key space with the code-based overload, keyed here by the
            // movement type's Bewegungsart.
            string cacheKey = "Lager:" + lagerbewegungsart.Bewegungsart;

            BehaviorConfig config = GetFromCache(cacheKey);

            if (config != null)
                return config;
            config = new BehaviorConfig();

            // The flags are checked in this order, so if several are set the last true one wins:
            // Zugang over Abgang over Umbuchung. If none is set, SetLagerWirkung is never called.
            if (lagerbewegungsart.IstUmbuchung) config.SetLagerWirkung(PalLagerwirkung.Umbuchung);
            if (lagerbewegungsart.IstAbgang) config.SetLagerWirkung(PalLagerwirkung.Abgang);
            if (lagerbewegungsart.IstZugang) config.SetLagerWirkung(PalLagerwirkung.Zugang);

            Add2CacheIfNotExists(cacheKey, config);

            return GetFromCache(cacheKey);
        }
        public static BehaviorConfig GetLager(Mandant man, string kennzeichen)
        {
            string cacheKey = "Lager:" + kennzeichen;

            BehaviorConfig config = GetFromCache(cacheKey);

            if (config != null)
                return config;

            Lagerbewegungsart lager =
                new Lagerbewegungsart(man, DateFunctions.AppDate)
                { Bewegungsart = kennzeichen };

            // If Bewegungsart reads back null or empty after being set, the code is rejected with
            // a NullReferenceException that names it, and nothing is cached.
            if (string.IsNullOrEmpty(lager.Bewegungsart)) throw new System.NullReferenceException("Lagerbewegungsart " + kennzeichen);

            return GetLager(lager);
        }

        /// <summary>
        /// Picking config, built fresh on each call: Umbuchung, FreigabeStatusZulaessigModus 12,
        /// negative pallet quantities not allowed, and the same switch of the stock check from
        /// Ignorieren to Fehler as in GetAbf.
        /// </summary>
        public static BehaviorConfig GetKomm(Mandant man)
        {
            BehaviorConfig config = new BehaviorConfig
            {
                FreigabeStatusZulaessigModus = 12,
                PaletteNegativeMengeZulassig = false,
                PalettePruefBestand = PalettenBestandCheck.Ignorieren
            };
            config.SetLagerWirkung(PalLagerwirkung.Umbuchung);

            if (man.PropertyManager.PropertiesAllUsers.GetLagerwirtschaftLagerbestandNegativ(0) != 0)
                config.PalettePruefBestand = PalettenBestandCheck.Fehler;

            return config;
        }
    }
}
